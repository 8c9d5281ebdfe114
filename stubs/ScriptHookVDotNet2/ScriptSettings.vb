' Stand-in for the script host's GTA.ScriptSettings: the keys of an ini file by section. A missing
' file holds no key, so every GetValue returns its default, as it does for a value that does not convert.
Imports System.Globalization
Imports System.IO

Namespace GTA
    Public Class ScriptSettings
        Private ReadOnly values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Shared Function Load(filename As String) As ScriptSettings
            Dim settings As New ScriptSettings()
            Dim lines As String()
            Try
                lines = File.ReadAllLines(filename)
            Catch ex As IOException
                Return settings
            End Try
            Dim section As String = ""
            For Each line As String In lines
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Dim split As Integer = line.IndexOf("="c)
                    settings.values(section & "]" & line.Substring(0, split).Trim()) = line.Substring(split + 1).Trim()
                End If
            Next
            Return settings
        End Function

        Public Function GetValue(Of T)(section As String, name As String, defaultvalue As T) As T
            Dim value As String = Nothing
            If Not values.TryGetValue(section & "]" & name, value) Then Return defaultvalue
            Try
                Return CType(Convert.ChangeType(value, GetType(T), CultureInfo.InvariantCulture), T)
            Catch ex As Exception
                Return defaultvalue
            End Try
        End Function
    End Class
End Namespace
