Imports System.Reflection

Namespace GaldeLio.Common6
    Partial Public Module HelperWpf
        ''' <summary>
        ''' Tells every command held by the object's public properties that can raise
        ''' CanExecuteChanged (RaiseCanExecuteChanged) to do so.
        ''' </summary>
        Public Sub RaiseAllDelegateCommandCanExecutes(owner As Object)
            If owner Is Nothing Then Return
            For Each prop In owner.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                If prop.GetIndexParameters.Length > 0 Then Continue For
                Dim raise = prop.PropertyType.GetMethod("RaiseCanExecuteChanged", Type.EmptyTypes)
                If raise Is Nothing Then Continue For
                Dim command = prop.GetValue(owner)
                If command IsNot Nothing Then raise.Invoke(command, Nothing)
            Next
        End Sub
    End Module
End Namespace
