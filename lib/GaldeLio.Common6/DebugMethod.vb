Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    ''' <summary>Logs the entry to a method when made and its exit when disposed (Using New DebugMethod(mode)).</summary>
    Public NotInheritable Class DebugMethod
        Implements IDisposable

        ''' <summary>
        ''' The mode, method and file are kept from construction, so that Dispose logs the exit
        ''' under the same values as the entry.
        ''' </summary>
        Private ReadOnly _Mode As DebugMode
        Private ReadOnly _Method As String
        Private ReadOnly _File As String

        Public Sub New(mode As DebugMode, Optional start As String = Nothing, <CallerMemberName> Optional method As String = "", <CallerFilePath> Optional file As String = "")
            _Mode = mode
            _Method = method
            _File = file
            ' The entry is logged here, so in a Using block the entry is written at its start and
            ' the exit at its end, even when an exception leaves the block.
            ___BRDebug.EnterMethod2(mode, start, method, file)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ___BRDebug.ExitMethod2(_Mode, Nothing, _Method, _File)
        End Sub
    End Class
End Namespace
