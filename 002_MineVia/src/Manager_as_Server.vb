''' <summary>
''' Joins the socket server to the form-side handling. It inherits TCP listening and socket
''' bookkeeping from FB_Socket.Socket_Server and implements Socket_Connection_Interface by
''' forwarding each call either to a base-class method or to a Form_Interface it owns. The handle_
''' calls for new connections, Flash data and ASP data go to Form_Interface. Form_Interface was
''' handed this object as its interface, so its print, send and close requests come back here and go
''' down to the base class. The Form_Interface is built in the constructor, so it exists before any
''' forwarded call.
''' </summary>
Public Class Manager_as_Server
    Inherits FB_Socket.Socket_Server
    Implements FB_Socket.Socket_Connection_Interface

    Private f As Manager_Main_Form
    Dim fi As Form_Interface


    ''' <summary>
    ''' DEBUG_MODE is not passed on; the base gets both listen ports and the timeout.
    ''' </summary>
    Public Sub New(ByVal f As Manager_Main_Form, ByVal FLASH_TCP_LISTEN_PORT As Integer, ByVal ASP_TCP_LISTEN_PORT As Integer, _
                   ByVal DEBUG_MODE As String, ByVal TCP_TIMEOUT As Integer)
        MyBase.New(FLASH_TCP_LISTEN_PORT, ASP_TCP_LISTEN_PORT, TCP_TIMEOUT)
        Me.f = f
        Me.fi = New Form_Interface(Me, f)
    End Sub


    Public Sub sci_MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements FB_Socket.Socket_Connection_Interface.sci_MyPrint
        Me.fi.MyPrint(ip_port, text, do_play, is_first_line, has_critic_data)
    End Sub
    Public Sub handle_Flash_Data_Received(ByVal ip_port As String, ByVal str As String, ByRef done_wait_for_next As Boolean) Implements FB_Socket.Socket_Connection_Interface.handle_Flash_Data_Received
        Me.fi.handle_Flash_Data_Received(ip_port, str, done_wait_for_next)
    End Sub
    Public Sub Close_Flash_Connection(ByVal site As String, ByVal ip_port As String) Implements FB_Socket.Socket_Connection_Interface.Close_Flash_Connection

        ' site is not used; the socket is found by ip_port alone.
        Dim soc As System.Net.Sockets.Socket = MyBase._get_Soc_by_IP(ip_port)
        soc.Close()     '     this will wake up the waiting thread in the expecting __handle_Flash() subroutine which sets connection_terminated = True
    End Sub
    Public Sub Close_All_Flash_Sockets(ByVal close_server As Boolean) Implements FB_Socket.Socket_Connection_Interface.Close_All_Flash_Sockets
        MyBase._close_All_Flash_Sockets(close_server)
    End Sub
    Public Sub close_Socket(ByVal soc As System.Net.Sockets.Socket) Implements FB_Socket.Socket_Connection_Interface.close_Socket
        MyBase._close_Socket(soc)
    End Sub
    Public Sub wait_for_next_Flash_data(ByVal ip_port As String) Implements FB_Socket.Socket_Connection_Interface.wait_for_next_Flash_data
        MyBase._wait_for_next_Flash_data(ip_port)
    End Sub
    Public Function get_Soc_by_IP(ByVal ip_port As String) As System.Net.Sockets.Socket Implements FB_Socket.Socket_Connection_Interface.get_Soc_by_IP
        Return MyBase._get_Soc_by_IP(ip_port)
    End Function
    ''' <summary>
    ''' Every call raises an exception. The handling in Form_Interface addresses sockets by ip_port
    ''' strings instead.
    ''' </summary>
    Public Function Get_Socket_IP(ByVal soc As System.Net.Sockets.Socket, Optional ByVal add_port As Boolean = False) As String Implements FB_Socket.Socket_Connection_Interface.Get_Socket_IP
        Throw New Exception("Get_Socket_IP not implemented.")
    End Function
    Public Sub send_a_Message_to_Flash(ByVal soc As System.Net.Sockets.Socket, ByVal msg As String) Implements FB_Socket.Socket_Connection_Interface.send_a_Message_to_Flash
        MyBase._send_a_Message(soc, msg)
    End Sub
    ''' <summary>
    ''' This overload also ignores site and routes by ip_port, while the one above sends on a given
    ''' socket.
    ''' </summary>
    Public Sub send_a_Message_to_Flash(ByVal site As String, ByVal ip_port As String, ByVal msg As String) Implements FB_Socket.Socket_Connection_Interface.send_a_Message_to_Flash
        MyBase._send_a_Message(ip_port, msg)
    End Sub
    Public Sub broadcast_Flash_Message(ByVal site As String, ByVal msg As String) Implements FB_Socket.Socket_Connection_Interface.broadcast_Flash_Message
        MyBase._broadcast_Flash_Message(msg, Nothing)
    End Sub
    Public Sub handle_Flash_New_Connect(ByVal ip_port As String) Implements FB_Socket.Socket_Connection_Interface.handle_Flash_New_Connect
        Me.fi.handle_Flash_New_Connect(ip_port)
    End Sub

    Public Function start_IP_Servers() As String Implements FB_Socket.Socket_Connection_Interface.start_IP_Servers
        ' The listening ports are printed before the servers start, and the base method's string
        ' is returned as is.
        Me.fi.MyPrint(Nothing, "Listening on TCP ports, Flash:" & Me.FLASH_TCP_LISTEN_PORT & " Asp:" & Me.ASP_TCP_LISTEN_PORT & ".", False, True, True)
        Return MyBase._start_TCP_Servers()
    End Function

    Public Sub handle_Asp_Data_Received(ByVal data_str As String) Implements FB_Socket.Socket_Connection_Interface.handle_Asp_Data_Received
        Me.fi.handle_Asp_Data_Received(data_str)
    End Sub
End Class
