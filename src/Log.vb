Namespace Global.Valtatia.Logging
    ''' <summary>
    ''' The debug log: each message goes to System.Diagnostics.Trace with a timestamp.
    ''' </summary>
    Public Class Log
        Public Shared Sub LogDebug(strMessage As String)
            Trace.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & strMessage)
        End Sub
    End Class
End Namespace
