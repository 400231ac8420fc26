''' <summary>
''' The clinic libraries' error log: each error that a Catch hands in is appended to ErrorLog.txt in
''' the user's Documents\.TCMA folder, with its time, message and stack trace.
''' </summary>
Public Class clsErrorLog

    Public Sub errLog(ByVal ex As Exception)
        Dim sFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".TCMA")
        IO.Directory.CreateDirectory(sFolder)
        IO.File.AppendAllText(IO.Path.Combine(sFolder, "ErrorLog.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.GetType().Name & ": " & ex.Message & Environment.NewLine & ex.StackTrace & Environment.NewLine)
    End Sub

End Class
