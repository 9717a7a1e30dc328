Option Explicit On

Imports System.IO

Public Class clsErrorLog

    ''' <summary>
    ''' Appends the time and the exception's text to ErrorLog.txt beside the running program.
    ''' </summary>
    Public Sub errLog(ByVal ex As Exception)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), _
                           Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.ToString & vbCrLf)
    End Sub
End Class
