Public Class DebuggerMode
    ''' <summary>
    ''' The folder that the logs go to: Logs, beside the running program.
    ''' </summary>
    Public Shared Function GetLogLocalPath() As String
        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")
    End Function
End Class
