' Shared helpers that format the current time for log text, plus a pattern check for dotted IP
' strings.
Imports System.Text.RegularExpressions

Public Class Utils

    Private Shared EngFormat As Globalization.CultureInfo = New Globalization.CultureInfo("en-us")

    Public Shared Function CurDateTimeString() As String
        ' The fixed en-us culture keeps month abbreviations in English on any machine, for example
        ' 5 Mar 14:07:09.
        Return DateTime.Now.ToString("d MMM HH:mm:ss", EngFormat)
    End Function

    Public Shared Function CurTimeString() As String
        Return DateTime.Now.ToString("HH:mm:ss")
    End Function

    Private Function Is_IP(ByVal ip As String) As Boolean
        Dim pattern As String = "^[0-9]*\.[0-9]*\.[0-9]*\.[0-9]*$"
        If Regex.IsMatch(ip, pattern) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
