Imports System.Globalization
''' <summary>
''' Writes per-site log lines and provides shared helpers for text boxes, message boxes and time
''' strings.
''' </summary>
Public Class Utils
    Public Sub New(ByVal SubSite As String)
        Me.SubSite = SubSite
    End Sub

    Private SubSite As String

    ''' <summary>
    ''' Fixed to en-US so month abbreviations are English whatever the machine's culture.
    ''' </summary>
    Private Shared EngFormat As CultureInfo = New System.Globalization.CultureInfo("en-us")
    ''''''''''''''''''''''
    ' Scroll text to bottom
    ''''''''''''''''''''''
    Public Shared Sub ScrollTextboxToBottom(ByVal tb As TextBox)
        tb.SelectionStart = tb.Text.Length
        tb.SelectionLength = 0
        tb.ScrollToCaret()
    End Sub

    Public Shared Sub ShowMessageBoxAtPointer(ByVal txt As String)
        ' Right-aligned, right-to-left layout with an empty title.
        MessageBox.Show( _
                txt, _
                "", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation, _
                MessageBoxDefaultButton.Button1, _
                MessageBoxOptions.RightAlign Or MessageBoxOptions.RtlReading, _
                False)
    End Sub

    '''''''''''''''''''''
    ' Returns some time()
    '''''''''''''''''''''
    Public Shared Function CurDateTimeString() As String
        ' Example: "5 Mar 14:07:09", with no year.
        Return Date.Now.ToString("d MMM HH:mm:ss", EngFormat)
    End Function

    '''''''''''''''''''''
    ' Returns some time()
    '''''''''''''''''''''
    Public Shared Function CurTimeString() As String
        ' Uses the current culture, unlike CurDateTimeString; HH gives a 24-hour clock.
        Return System.DateTime.Now.ToString("HH:mm:ss")
    End Function

    '''''''''''
    ' Print Log
    '''''''''''
    Public Sub Print_to_Log(ByVal txt As String)
        ' Appends one timestamped line to data\<SubSite>_FB_Router_log.txt, relative to the
        ' current directory. The data folder must already exist.
        My.Computer.FileSystem.WriteAllText( _
        "data\" & SubSite & "_FB_Router_log.txt", _
        "[" & CurDateTimeString() & "] " & txt & ControlChars.NewLine, True)
    End Sub
End Class
