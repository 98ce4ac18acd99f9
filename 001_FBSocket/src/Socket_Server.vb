' Runs two TCP listeners and relays traffic between their clients and the handle_ methods called
' through the shared field i, which the constructor points at the newest instance. Flash clients
' stay connected: each accepted socket is recorded in Server_Sockets_ht, read one buffer at a
' time, and found again by its "address:port" text whenever a re-read, send or close needs it. Asp
' clients get exactly one read, after which the socket is closed and the text is handed on. Every
' accept and receive is asynchronous, and each callback arms the next one. Outgoing Flash messages
' end with a single zero byte.
Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Socket_Server
    'Listen to Flash on TCP
    Public Shared i As Socket_Connection_Interface
    Public FLASH_TCP_LISTEN_PORT As Integer
    Public ASP_TCP_LISTEN_PORT As Integer
    Public TCP_TIMEOUT As Integer
    Public FlashReceiveCallBack As AsyncCallback
    Public Asp_Receive_CallBack As AsyncCallback

    Sub New(ByVal FLASH_TCP_LISTEN_PORT As Integer, ByVal ASP_TCP_LISTEN_PORT As Integer, ByVal TCP_TIMEOUT As Integer)
        ' Because i is Shared, each new instance overwrites it, so handler calls from every
        ' instance go to the last one built.
        i = Me
        Me.FLASH_TCP_LISTEN_PORT = FLASH_TCP_LISTEN_PORT
        Me.ASP_TCP_LISTEN_PORT = ASP_TCP_LISTEN_PORT
        Me.TCP_TIMEOUT = TCP_TIMEOUT
    End Sub


    Public Function _start_TCP_Servers() As String
        Dim Res As String
        ' Flash is started first. If it fails, the Asp listener is never attempted; if only the
        ' Asp bind fails, the Flash listener stays up.
        Res = do_Start_TCP_Server(Flash_TCP_Server_Socket, FLASH_TCP_LISTEN_PORT, "flash")
        If Res IsNot Nothing Then Return Res
        Res = do_Start_TCP_Server(Asp_TCP_Server_Socket, ASP_TCP_LISTEN_PORT, "asp")
        Return Res
    End Function

    ''' <summary>
    ''' s is ByRef so the new socket lands directly in the caller's listener field, which the accept
    ''' callbacks later read.
    ''' </summary>
    Private Function do_Start_TCP_Server(ByRef s As Socket, ByRef port As Integer, ByVal type As String) As String
        s = New Net.Sockets.Socket(AddressFamily.InterNetwork, _
                SocketType.Stream, ProtocolType.Tcp)

        Try
            ' A bind failure closes the socket and returns display text instead of throwing;
            ' Nothing means the listener is up.
            s.Bind(New IPEndPoint(IPAddress.Any, port))
        Catch ex As Exception
            s.Close()
            Return "נראה שאפליקציה דומה רצה כבר" & vbCrLf & "נא לסגור ולהריץ שוב"
        End Try
        ' Backlog of 4 pending connections. One accept is outstanding at a time, and each accept
        ' callback arms the next.
        s.Listen(4) 'isMacFB ? 100 : 4
        If type = "flash" Then
            s.BeginAccept(New AsyncCallback(AddressOf on_Flash_Client_Connect), Nothing)
        Else
            s.BeginAccept(New AsyncCallback(AddressOf on_Asp_Client_Connect), Nothing)
        End If
        Return Nothing
    End Function


    Public Flash_TCP_Server_Socket As Socket


    ''' <summary>
    ''' Unlike the Flash listener this field is Shared, so starting a second instance replaces the
    ''' listener every instance's Asp callback uses.
    ''' </summary>
    Public Shared Asp_TCP_Server_Socket As Socket

    ''''''''' HERE I SEE A NEW TCP CONNECT FROM FLASH
    Private Sub on_Flash_Client_Connect(ByVal asyn As IAsyncResult)
        Dim s As Socket
        Try
            ' EndAccept throws once the listener has been closed, or for one client whose
            ' connection failed; the accept is armed again, which a closed listener refuses.
            s = Flash_TCP_Server_Socket.EndAccept(asyn)
        Catch ex As Exception
            Try
                Flash_TCP_Server_Socket.BeginAccept(New AsyncCallback(AddressOf on_Flash_Client_Connect), Nothing)
            Catch
            End Try
            Exit Sub
        End Try


        Try
            ' The socket enters the table before its first read is armed, so the read callback's
            ' address:port lookup can find it. Reading is armed before the handler hears of the
            ' connection.
            Server_Sockets_ht.Add(s, Nothing)
            _wait_for_next_Flash_data(s)
            Flash_TCP_Server_Socket.BeginAccept(New AsyncCallback(AddressOf on_Flash_Client_Connect), Nothing)
            Dim remote_ip As String = _get_Socket_IP(s, True)
            i.handle_Flash_New_Connect(remote_ip)


        Catch ex As ObjectDisposedException
            Throw New Exception("on_Flash_Client_Connect: Socket has been closed.")
        End Try
    End Sub


    ''' <summary>
    ''' On a lookup miss Nothing is passed on, and the overload below throws inside its Try and
    ''' swallows the error, so reading for that client stops.
    ''' </summary>
    Public Sub _wait_for_next_Flash_data(ByVal ip_port As String)
        _wait_for_next_Flash_data(_get_Soc_by_IP(ip_port))
    End Sub

    Public Sub _wait_for_next_Flash_data(ByVal soc As Socket)
        If FlashReceiveCallBack Is Nothing Then
            FlashReceiveCallBack = New AsyncCallback(AddressOf on_Flash_Data_Received)
        End If
        ' A fresh packet per read gives each receive its own 65537-byte buffer and carries the
        ' socket to the callback.
        Dim theSocPkt As SocketPacket = New SocketPacket
        theSocPkt.m_currentSocket = soc

        Try
            soc.BeginReceive(theSocPkt.dataBuffer, 0, theSocPkt.dataBuffer.Length, SocketFlags.None, FlashReceiveCallBack, theSocPkt)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The one-byte zero array that _send_a_Message sends after each message as its delimiter.
    ''' </summary>
    Private null_ba As Byte() = New Byte() {0}


    ''''''''' HERE I SEE A MSG FROM FLASH
    Private Sub on_Flash_Data_Received(ByVal asyn As System.IAsyncResult)
        Dim socketData As SocketPacket = Nothing
        Dim remote_ip_port As String = Nothing
        Dim strReturnData As String = Nothing
        ' A failed read comes back as a lone NUL and a closed connection as no text, so after the
        ' Replace both reach the handler as an empty string.
        get_Flash_Data(asyn, socketData, remote_ip_port, strReturnData)

        Dim done_wait_for_next As Boolean = False
        ' Every NUL is removed, not only trailing ones: "<A/>\0<B/>" reaches the handler as
        ' "<A/><B/>".
        strReturnData = strReturnData.Replace(vbNullChar, "")
        ' The handler can set done_wait_for_next to stop this socket from being read again.
        i.handle_Flash_Data_Received(remote_ip_port, strReturnData, done_wait_for_next)
        If done_wait_for_next Then Exit Sub
        Try
            ' The socket is looked up again by address:port rather than reused; a miss is
            ' swallowed and ends reading for that client.
            _wait_for_next_Flash_data(remote_ip_port)
        Catch ex As Exception
        End Try
        Exit Sub

    End Sub


    Private Sub on_Asp_Client_Connect(ByVal asyn As IAsyncResult)
        Try
            If Asp_Receive_CallBack Is Nothing Then
                Asp_Receive_CallBack = New AsyncCallback(AddressOf on_Asp_Data_Received)
            End If
            Dim s As Socket = Asp_TCP_Server_Socket.EndAccept(asyn)
            Dim theSocPkt As New SocketPacket
            theSocPkt.m_currentSocket = s
            s.BeginReceive(theSocPkt.dataBuffer, 0, theSocPkt.dataBuffer.Length, _
                        SocketFlags.None, Asp_Receive_CallBack, theSocPkt)

            ' The next accept is armed only after this client's read is set up; if anything above
            ' throws, the Catch arms it instead.
            Asp_TCP_Server_Socket.BeginAccept(New AsyncCallback(AddressOf on_Asp_Client_Connect), Nothing)

        Catch ex As Exception
            ' One client's failure arms the accept again; a closed listener refuses it.
            Try
                Asp_TCP_Server_Socket.BeginAccept(New AsyncCallback(AddressOf on_Asp_Client_Connect), Nothing)
            Catch
            End Try
        End Try
    End Sub

    Private Sub on_Asp_Data_Received(ByVal asyn As System.IAsyncResult)
        Dim socketData As SocketPacket = Nothing
        Dim remote_ip_port As String = Nothing
        Dim strReturnData As String = Nothing
        get_Flash_Data(asyn, socketData, remote_ip_port, strReturnData)
        ' The socket is closed right after its one read, so only what that read returned is
        ' handled. Asp sockets were never added to Server_Sockets_ht, and Hashtable.Remove of a
        ' missing key does nothing.
        _close_Socket(socketData.m_currentSocket)
        ' A failed read yields a lone NUL, which this trim turns into an empty string for the
        ' handler.
        strReturnData = strReturnData.TrimEnd(Chr(0))
        i.handle_Asp_Data_Received(strReturnData)
    End Sub


    Public Sub _close_Socket(ByVal soc As Socket)
        soc.Close()
        Server_Sockets_ht.Remove(soc)
    End Sub

    Public Sub CloseServer(ByVal soc As Socket)
        ' Both directions are shut down first; the disconnect, with reuse allowed, then completes
        ' asynchronously, and CloseSocketCallback closes the socket.
        soc.Shutdown(SocketShutdown.Both)
        soc.BeginDisconnect(True, New AsyncCallback(AddressOf CloseSocketCallback), soc)
    End Sub

    Private Sub CloseSocketCallback(ByVal ar As IAsyncResult)
        Dim s As Socket = CType(ar.AsyncState, Socket)
        s.EndDisconnect(ar)
        s.Close()
    End Sub

    Private Sub _wait_for_next_Asp_data(ByVal soc As Socket)
        If Asp_Receive_CallBack Is Nothing Then
            Asp_Receive_CallBack = New AsyncCallback(AddressOf on_Asp_Data_Received)
        End If
        Dim theSocPkt As SocketPacket = New SocketPacket
        theSocPkt.m_currentSocket = soc
        soc.BeginReceive(theSocPkt.dataBuffer, 0, theSocPkt.dataBuffer.Length, SocketFlags.None, Asp_Receive_CallBack, theSocPkt)
    End Sub
    Private Class SocketPacket
        Public m_currentSocket As Socket
        Public dataBuffer(65536) As Byte
    End Class
    ''''''''''' end listen on port
    ''''''''' HERE I SEE A MSG FROM FLASH
    Private Sub get_Flash_Data(ByVal asyn As System.IAsyncResult, ByRef socketData As SocketPacket, ByRef remote_ip_port As String, ByRef strReturnData As String)
        socketData = CType(asyn.AsyncState, SocketPacket)

        'get client ip
        Dim iRx As Integer
        Try
            remote_ip_port = _get_Socket_IP(socketData.m_currentSocket, True)

            ' _get_Socket_IP catches its own errors, so only EndReceive can reach this Catch.
            iRx = socketData.m_currentSocket.EndReceive(asyn)
        Catch ex As Exception
            strReturnData = Chr(0)
            Exit Sub
        End Try
        ' Only the first iRx bytes are decoded, so the buffer's unused zero bytes never enter the
        ' text.
        strReturnData = Encoding.UTF8.GetString(socketData.dataBuffer, 0, iRx)
        strReturnData = strReturnData.TrimEnd(Chr(0))
    End Sub
#Region " find socket by IP "
    'version with port
    Public Function _get_Socket_IP(ByVal soc As Socket, Optional ByVal add_port As Boolean = False) As String
        Dim ip_ep As IPEndPoint = Nothing
        Try
            ip_ep = CType(soc.RemoteEndPoint, IPEndPoint)
        Catch ex As Exception
            Return Nothing
        End Try
        Dim ip As String = ip_ep.Address.ToString
        ' With add_port the result has the form "address:port", the same text the Flash handlers
        ' receive and the lookup below compares against.
        If add_port Then ip = ip & ":" & ip_ep.Port.ToString
        Return ip
    End Function

    Public Function _get_Soc_by_IP(ByVal ip_port As String) As Socket
        ' Makes up to ten linear scans. A scan that throws, as enumeration can while another
        ' thread changes the table, sleeps 50 ms; a clean scan with no match repeats at once, so a
        ' miss costs ten scans before Nothing is returned.
        For retry As Integer = 1 To 10   '1 sec
            Try
                Dim soc As Socket
                Dim c_ip_port As String
                Dim c As IEnumerator = Server_Sockets_ht.Keys.GetEnumerator
                While c.MoveNext
                    soc = c.Current
                    c_ip_port = _get_Socket_IP(soc, True)
                    If c_ip_port = ip_port Then
                        Return soc
                    End If
                End While

            Catch ex As Exception
                Threading.Thread.Sleep(50)
            End Try
        Next
        Return Nothing
    End Function

    Public Sub _close_Flash_Socket(ByVal ip_port)
        Try
            ' An unknown ip_port makes the lookup return Nothing and the close throw; the error is
            ' swallowed, so closing a client that is already gone has no effect.
            _close_Socket(_get_Soc_by_IP(ip_port))
        Catch ex As Exception
        End Try
    End Sub

    Public Sub _close_All_Flash_Sockets(ByVal close_server As Boolean)
        ' With close_server the listener is closed first, so accepting stops before the existing
        ' sockets are closed.
        If close_server AndAlso Flash_TCP_Server_Socket IsNot Nothing Then
            Flash_TCP_Server_Socket.Close()
        End If
        Dim sl As New System.Collections.Generic.List(Of Socket)
        ' The keys are copied first because _close_Socket removes entries, and removing from a
        ' Hashtable during enumeration throws. A visitor leaving meanwhile removes one too, so they
        ' are read from a clone.
        For Each s As Socket In CType(Server_Sockets_ht.Clone(), Hashtable).Keys
            sl.Add(s)
        Next
        Try
            For Each s As Socket In sl
                _close_Socket(s)
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Function _send_a_Message(ByVal soc As Socket, ByVal msg As String) As String
        Dim byData() As Byte = System.Text.Encoding.UTF8.GetBytes(msg)
        Try
            ' The 50 ms send timeout is set on every call, so a slow client makes the send fail
            ' with error text instead of blocking a broadcast for long.
            soc.SendTimeout = 50
            soc.Send(byData)
            ' The single zero byte after the UTF-8 bytes delimits messages: "<X/>" goes out as 4
            ' bytes, then one 0.
            soc.Send(null_ba)
        Catch ex As Exception
            ' The exception text is returned rather than thrown; Nothing means both sends
            ' completed.
            Return ex.ToString
        End Try
        Return Nothing
    End Function
    Public Sub _send_a_Message(ByVal ip_port As String, ByVal msg As String)
        ' A lookup miss gives Nothing, whose SendTimeout access throws inside the Try above, and
        ' the returned error text is dropped here.
        Dim soc As Socket = _get_Soc_by_IP(ip_port)
        _send_a_Message(soc, msg)
    End Sub

    ''' <summary>Send a message to all Flash Users, except for one that we might know already has it.</summary>
    ''' <param name="skip_soc">Send to everyone except this one. can be nothing for all </param>
    Public Sub _broadcast_Flash_Message(ByVal msg As String, Optional ByVal skip_soc As Socket = Nothing)
        ' Iterating a clone lets clients join or leave meanwhile. skip_soc is compared by
        ' reference, and a failed send only returns text, so the loop continues to the remaining
        ' clients.
        For Each soc As Socket In CType(Server_Sockets_ht.Clone(), Hashtable).Keys
            If soc Is skip_soc Then Continue For
            _send_a_Message(soc, msg)
        Next
    End Sub
#End Region

#Region "hash tables of connections"


    ' Synchronized: sockets are added on the accept thread and removed on receive threads.
    Public Server_Sockets_ht As Hashtable = Hashtable.Synchronized(New Hashtable)



    Public Class UDP_Unused
        Public UDP_LISTEN_PORT As Integer
        Public Shared receivingFlashUdpClient As Net.Sockets.UdpClient
        Private Sub start_UDP_Server()
            receivingFlashUdpClient = New UdpClient(UDP_LISTEN_PORT)
            Dim myThread As System.Threading.Thread = New _
            System.Threading.Thread(AddressOf receive_UDP_Messages)
            myThread.Start()
        End Sub

        Sub receive_UDP_Messages()
            Dim RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
            While True
                Dim receiveBytes As [Byte]()
                Try
                    receiveBytes = receivingFlashUdpClient.Receive(RemoteIpEndPoint)
                Catch ex As Exception
                    Exit Sub
                End Try
                Dim returnData As String = Encoding.UTF8.GetString(receiveBytes)
                Socket_Server.i.handle_Asp_Data_Received(returnData)
            End While
        End Sub
        Public Sub Close_UDP()
            If receivingFlashUdpClient IsNot Nothing Then
                receivingFlashUdpClient.Close()
            End If
        End Sub
    End Class
#End Region


End Class
