Imports System.IO

''' <summary>Appends errors to ErrorLog.txt beside the host program.</summary>
Public Class clsErrorLog
    Public Sub errLog(ByVal ex As Exception)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), _
                           Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.ToString() & Environment.NewLine)
    End Sub
End Class
