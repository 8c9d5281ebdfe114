Imports System.IO

''' <summary>
''' Writes the scripts' errors to a log file in the scripts folder, beside the ini.
''' </summary>
Public Class Logger

    Public Shared Sub Log(message As String)
        File.AppendAllText("scripts\TELDAZA-CV16LN.log", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
    End Sub
End Class
