Imports System.Reflection

Namespace GaldeLio.Common6
    Partial Public Module ___BRGeneral
        ''' <summary>The running program's product name (its assembly's product, else its name).</summary>
        Public Function GetApplicationProductName() As String
            Dim program = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
            Dim product = program.GetCustomAttribute(Of AssemblyProductAttribute)()?.Product
            Return If(String.IsNullOrWhiteSpace(product), program.GetName().Name, product)
        End Function
    End Module
End Namespace
