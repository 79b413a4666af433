Public Class clsErrorLog

    'Appends the time, message and stack trace of ex to ErrorLog.txt beside the program.
    Public Sub errLog(ex As Exception)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"),
                              Now.ToString("yyyy/MM/dd HH:mm:ss") & " " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Sub

End Class
