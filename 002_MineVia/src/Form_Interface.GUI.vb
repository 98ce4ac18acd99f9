Partial Public Class Form_Interface

    ' Socket threads call these. Each hands the call to the form's member of the same name, on the
    ' form's UI thread.
    Public Sub MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, _
                       ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements FB_Socket.GUI_Interface.MyPrint
        f.Invoke(New InvokeDelegatePrintOut(AddressOf f.PrintOut), ip_port, text, do_play, is_first_line, has_critic_data)
    End Sub

    Sub add_Tab(ByVal ip_port As String, ByVal Nickname As String)
        f.Invoke(New InvokeDelegateAddTab(AddressOf f.add_Tab), ip_port, Nickname)
    End Sub

    Sub change_Tab_Title(ByVal ti As Tab_Info, ByVal nickname As String, ByVal flash_cookie As String)
        f.Invoke(New InvokeDelegateChangeTabTitle(AddressOf f.change_Tab_Title), ti, nickname, flash_cookie)
    End Sub

    Sub PlaySound(ByVal type As Sound_Notifier.Type, ByVal play As Boolean)
        f.Invoke(New InvokeDelegatePlaySound(AddressOf f.PlaySound), type, play)
    End Sub

    Sub handle_Flash_Connection_Terminated(ByVal ip_port As String, ByVal reason As String)
        f.Invoke(New InvokeDelegateConnectionTerminated(AddressOf f.handle_Flash_Connection_Terminated), ip_port, reason)
    End Sub

End Class
