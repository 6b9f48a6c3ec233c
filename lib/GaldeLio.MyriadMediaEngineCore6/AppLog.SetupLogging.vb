Namespace GaldeLio.MyriadMediaEngineCore6
    Partial Public Class AppLog
        ''' <summary>Writes each later entry to a daily file in folder, named after the folder.</summary>
        Public Sub SetupLogging(folder As String, flags As FileFlags)
            SetupLogging(folder, IO.Path.GetFileName(folder.TrimEnd("\"c, "/"c)), flags, True)
        End Sub
    End Class
End Namespace
