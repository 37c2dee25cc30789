' Targets a log file named by today's yyyy-MM-dd date in the application's log folder, creating
' that folder if absent.
Imports System.IO

Public Class FileLogTool
    Inherits FileTool

    Sub New()
        MyBase.New(AppDomain.CurrentDomain.BaseDirectory + "log\" + Date.Now.ToString("yyyy-MM-dd") + ".log")
        If Not Directory.Exists(AppDomain.CurrentDomain.BaseDirectory + "log") Then
            Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory + "log")
        End If
    End Sub

End Class
