''' <summary>
''' The router's main window: starts Router_Socket_Server on the ports of the router's settings,
''' shows its log and the counts of managers and sessions.
''' </summary>
Public Class FB_Router_Form

    Private rss As Router_Socket_Server
    Private log As New Utils("")

    Private Sub FB_Router_Form_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        With My.Settings
            rss = New Router_Socket_Server(.FLASH_TCP_LISTEN_PORT, .ASP_TCP_LISTEN_PORT, .TCP_TIMEOUT, Me)
            MyPrint(Nothing, "FB Router started on " & Utils.CurDateTimeString() & ", listening on TCP ports, Flash:" & _
                    .FLASH_TCP_LISTEN_PORT & " Asp:" & .ASP_TCP_LISTEN_PORT & ".", False, True, True)
        End With
        Dim err As String = rss.start_IP_Servers()
        If err IsNot Nothing Then
            Utils.ShowMessageBoxAtPointer(err)
            Application.Exit()
        End If
    End Sub

    ''' <summary>Adds the line to the log box and to the router's log file, on the UI thread.</summary>
    Public Sub MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean)
        If InvokeRequired Then
            BeginInvoke(New Router_Socket_Server.InvokeDelegatePrintLog(AddressOf MyPrint), ip_port, text, do_play, is_first_line, has_critic_data)
            Return
        End If
        Dim line As String = If(ip_port Is Nothing, "", "(" & ip_port & ") ") & text
        LogTextBox.Text &= line & vbNewLine
        Utils.ScrollTextboxToBottom(LogTextBox)
        log.Print_to_Log(IIf(is_first_line, vbNewLine, "") & line)
    End Sub

    Public Sub Update_nManagers(ByVal n As Integer)
        ManagersLabel.Text = "Managers: " & n
    End Sub

    Public Sub Update_nSessions(ByVal n As Integer)
        SessionsLabel.Text = "Sessions: " & n
    End Sub

End Class
