''' <summary>
''' Client_Mode: the manager reaches its visitors through the router. Messages for visitors go to
''' the router wrapped in one element that names the Site, the Type and, for one visitor, its
''' IP_PORT.
''' </summary>
Public Class Manager_as_Client
    Inherits FB_Socket.Socket_Client
    Implements FB_Socket.Socket_Connection_Interface

    ''' <summary>
    ''' Receives the visitor events this class forwards. It is built from this connection and the
    ''' form.
    ''' </summary>
    Dim fi As Form_Interface

    Public Sub New(ByVal full_site_path As String, ByVal server_ip As String, ByVal server_port As Integer, _
                   ByVal cb As FB_Socket.Client_Interface, ByVal f As Manager_Main_Form)
        MyBase.New(full_site_path, server_ip, server_port, cb, f)
        ' Runs after the base constructor, so the object handed to Form_Interface is already set
        ' up as a client.
        Me.fi = New Form_Interface(Me, f)
    End Sub

    Private Sub Send_to_Router(ByVal site As String, ByVal type As String, ByVal ip_port As String, ByVal msg As String)
        ' A Nothing ip_port leaves out the IP_PORT attribute. The broadcast relies on this.
        Send_Message("<Manager_Message Site=""" & site & """ Type=""" & type & """" & _
                     If(ip_port Is Nothing, "", " IP_PORT=""" & ip_port & """") & ">" & msg & "</Manager_Message>")
    End Sub

    Public Sub send_a_Message_to_Flash(ByVal site As String, ByVal ip_port As String, ByVal msg As String) Implements FB_Socket.Socket_Connection_Interface.send_a_Message_to_Flash
        Send_to_Router(site, "FLASH_MESSAGE", ip_port, msg)
    End Sub
    ''' <summary>
    ''' The socket is turned into its "ip:port" text, and the message goes to this client's own
    ''' site.
    ''' </summary>
    Public Sub send_a_Message_to_Flash(ByVal soc As System.Net.Sockets.Socket, ByVal msg As String) Implements FB_Socket.Socket_Connection_Interface.send_a_Message_to_Flash
        send_a_Message_to_Flash(full_site_path, Get_Socket_IP(soc, True), msg)
    End Sub
    ''' <summary>
    ''' Sent with no IP_PORT, so the router is not pointed at a single visitor.
    ''' </summary>
    Public Sub broadcast_Flash_Message(ByVal site As String, ByVal msg As String) Implements FB_Socket.Socket_Connection_Interface.broadcast_Flash_Message
        Send_to_Router(site, "BROADCAST_FLASH_MESSAGE", Nothing, msg)
    End Sub

    Public Sub handle_Flash_New_Connect(ByVal ip_port As String) Implements FB_Socket.Socket_Connection_Interface.handle_Flash_New_Connect
        Me.fi.handle_Flash_New_Connect(ip_port)
    End Sub
    ''' <summary>
    ''' done_wait_for_next is passed ByRef all the way through, so what Form_Interface sets reaches
    ''' this method's caller.
    ''' </summary>
    Public Sub handle_Flash_Data_Received(ByVal ip_port As String, ByVal msg As String, ByRef done_wait_for_next As Boolean) Implements FB_Socket.Socket_Connection_Interface.handle_Flash_Data_Received
        Me.fi.handle_Flash_Data_Received(ip_port, msg, done_wait_for_next)
    End Sub
    Public Sub handle_Asp_Data_Received(ByVal data_str As String) Implements FB_Socket.Socket_Connection_Interface.handle_Asp_Data_Received
        Me.fi.handle_Asp_Data_Received(data_str)
    End Sub
    Public Sub sci_MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements FB_Socket.Socket_Connection_Interface.sci_MyPrint
        Me.fi.MyPrint(ip_port, text, do_play, is_first_line, has_critic_data)
    End Sub

    ''' <summary>
    ''' Nothing is listened on in this mode. Starting means connecting to the router and returning
    ''' whatever Connect_to_FB_Router returns.
    ''' </summary>
    Public Function start_IP_Servers() As String Implements FB_Socket.Socket_Connection_Interface.start_IP_Servers
        Return Connect_to_FB_Router()
    End Function
    ''' <summary>
    ''' close_server is ignored. The client's own connection is closed.
    ''' </summary>
    Public Sub Close_All_Flash_Sockets(ByVal close_server As Boolean) Implements FB_Socket.Socket_Connection_Interface.Close_All_Flash_Sockets
        Close()
    End Sub
    ''' <summary>
    ''' site is ignored. The socket is found from ip_port alone.
    ''' </summary>
    Public Sub Close_Flash_Connection(ByVal site As String, ByVal ip_port As String) Implements FB_Socket.Socket_Connection_Interface.Close_Flash_Connection
        _close_Socket(_get_Soc_by_IP(ip_port))
    End Sub
    Public Function Get_Socket_IP(ByVal soc As System.Net.Sockets.Socket, Optional ByVal add_port As Boolean = False) As String Implements FB_Socket.Socket_Connection_Interface.Get_Socket_IP
        Return _get_Socket_IP(soc, add_port)
    End Function
    Public Function get_Soc_by_IP(ByVal ip_port As String) As System.Net.Sockets.Socket Implements FB_Socket.Socket_Connection_Interface.get_Soc_by_IP
        Return _get_Soc_by_IP(ip_port)
    End Function
    Public Sub close_Socket(ByVal soc As System.Net.Sockets.Socket) Implements FB_Socket.Socket_Connection_Interface.close_Socket
        _close_Socket(soc)
    End Sub
    ' The router reads each visitor itself, so there is nothing to arm here.
    Public Sub wait_for_next_Flash_data(ByVal ip_port As String) Implements FB_Socket.Socket_Connection_Interface.wait_for_next_Flash_data
    End Sub
End Class
