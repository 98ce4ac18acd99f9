Partial Public Class Form_Interface

    ' Socket threads call these. Each hands the call to the form's member of the same name, on the
    ' form's UI thread.
    Public Sub MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, _
                       ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements FB_Socket.GUI_Interface.MyPrint
        On_UI_Thread(New InvokeDelegatePrintOut(AddressOf f.PrintOut), ip_port, text, do_play, is_first_line, has_critic_data)
    End Sub

    Sub add_Tab(ByVal ip_port As String, ByVal Nickname As String)
        On_UI_Thread(New InvokeDelegateAddTab(AddressOf f.add_Tab), ip_port, Nickname)
    End Sub

    Sub change_Tab_Title(ByVal ti As Tab_Info, ByVal nickname As String, ByVal flash_cookie As String)
        On_UI_Thread(New InvokeDelegateChangeTabTitle(AddressOf f.change_Tab_Title), ti, nickname, flash_cookie)
    End Sub

    Sub PlaySound(ByVal type As Sound_Notifier.Type, ByVal play As Boolean)
        On_UI_Thread(New InvokeDelegatePlaySound(AddressOf f.PlaySound), type, play)
    End Sub

    Sub handle_Flash_Connection_Terminated(ByVal ip_port As String, ByVal reason As String)
        On_UI_Thread(New InvokeDelegateConnectionTerminated(AddressOf f.handle_Flash_Connection_Terminated), ip_port, reason)
    End Sub

    Private Sub On_UI_Thread(ByVal d As [Delegate], ByVal ParamArray args() As Object)
        Try
            f.Invoke(d, args)
        Catch ex As Exception When f.IsDisposed
            ' The window has closed (the program is exiting): there is nothing left to show it on.
        End Try
    End Sub

End Class
