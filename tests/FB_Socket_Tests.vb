Imports System.Collections.Concurrent
Imports FB_Socket

''' <summary>The library's caller: a Socket_Server subclass that records what it hears.</summary>
Public Class Recording_Server
    Inherits Socket_Server
    Implements Socket_Connection_Interface

    Public Connected As New ConcurrentQueue(Of String)
    Public Received As New ConcurrentQueue(Of String)
    Public Asp As New ConcurrentQueue(Of String)

    Sub New()
        ' Two distinct ports come from Free_Port, whose counter only rises, so the two listeners
        ' never get the same port.
        MyBase.New(Free_Port(), Free_Port(), 60)
    End Sub
    Public Sub handle_Flash_New_Connect(ByVal ip_port As String) Implements Socket_Connection_Interface.handle_Flash_New_Connect
        Connected.Enqueue(ip_port)
    End Sub
    ''' <summary>
    ''' Each message is recorded as the key, a space, then the text, which is the form the tests
    ''' search for. done_wait_for_next becomes True only for an empty message, the one the
    ''' connection test expects once the visitor hangs up.
    ''' </summary>
    Public Sub handle_Flash_Data_Received(ByVal ip_port As String, ByVal msg As String, ByRef done_wait_for_next As Boolean) Implements Socket_Connection_Interface.handle_Flash_Data_Received
        Received.Enqueue(ip_port & " " & msg)
        done_wait_for_next = (msg = "")
    End Sub
    Public Sub handle_Asp_Data_Received(ByVal data_str As String) Implements Socket_Connection_Interface.handle_Asp_Data_Received
        Asp.Enqueue(data_str)
    End Sub
    Public Sub send_a_Message_to_Flash(ByVal soc As Socket, ByVal msg As String) Implements Socket_Connection_Interface.send_a_Message_to_Flash
    End Sub
    Public Sub send_a_Message_to_Flash(ByVal site As String, ByVal ip_port As String, ByVal msg As String) Implements Socket_Connection_Interface.send_a_Message_to_Flash
    End Sub
    Public Sub broadcast_Flash_Message(ByVal site As String, ByVal msg As String) Implements Socket_Connection_Interface.broadcast_Flash_Message
    End Sub
    Public Sub sci_MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements Socket_Connection_Interface.sci_MyPrint
    End Sub
    ''' <summary>
    ''' The fixture asserts this returns Nothing, so Nothing means the base class's
    ''' _start_TCP_Servers succeeded and any other value is its error text.
    ''' </summary>
    Public Function start_IP_Servers() As String Implements Socket_Connection_Interface.start_IP_Servers
        Return _start_TCP_Servers()
    End Function
    ''' <summary>
    ''' Asp_TCP_Server_Socket is closed here right after the base call, so the fixture's Dispose
    ''' also stops the ASP listener.
    ''' </summary>
    Public Sub Close_All_Flash_Sockets(ByVal close_server As Boolean) Implements Socket_Connection_Interface.Close_All_Flash_Sockets
        _close_All_Flash_Sockets(close_server)
        Asp_TCP_Server_Socket.Close()
    End Sub
    Public Sub Close_Flash_Connection(ByVal site As String, ByVal ip_port As String) Implements Socket_Connection_Interface.Close_Flash_Connection
    End Sub
    ''' <summary>
    ''' These pass-throughs let tests compare the public lookups with the base class's underscore
    ''' methods on the same instance.
    ''' </summary>
    Public Function Get_Socket_IP(ByVal soc As Socket, Optional ByVal add_port As Boolean = False) As String Implements Socket_Connection_Interface.Get_Socket_IP
        Return _get_Socket_IP(soc, add_port)
    End Function
    Public Function get_Soc_by_IP(ByVal ip_port As String) As Socket Implements Socket_Connection_Interface.get_Soc_by_IP
        Return _get_Soc_by_IP(ip_port)
    End Function
    Public Sub close_Socket(ByVal soc As Socket) Implements Socket_Connection_Interface.close_Socket
    End Sub
    Public Sub wait_for_next_Flash_data(ByVal ip_port As String) Implements Socket_Connection_Interface.wait_for_next_Flash_data
    End Sub
End Class

''' <summary>The library's caller on the manager's side of Socket_Client.</summary>
Public Class Recording_Client
    Implements GUI_Interface, Client_Interface

    ''' <summary>
    ''' Messages keep the order in which they were handed over, which the split-message test
    ''' compares as an array.
    ''' </summary>
    Public Messages As New ConcurrentQueue(Of String)
    Public Terminated As Integer
    Public Sub MyPrint(ByVal ip_port As String, ByVal text As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements GUI_Interface.MyPrint
    End Sub
    Public Sub New_Message_Received(ByVal ip_port As String, ByVal msg As String) Implements Client_Interface.New_Message_Received
        Messages.Enqueue(msg)
    End Sub
    Public Sub Connection_Terminated() Implements Client_Interface.Connection_Terminated
        ' Interlocked keeps the count exact if the callback and the test's reads overlap; the test
        ' expects exactly 1.
        Threading.Interlocked.Increment(Terminated)
    End Sub
End Class

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own Recording_Server on fresh
''' ports, started in New and closed in Dispose.
''' </summary>
Public Class Socket_Server_Tests
    Implements IDisposable

    Private s As New Recording_Server()

    Sub New()
        ' Any text here is a start error and fails the test before it runs.
        Assert.Null(s.start_IP_Servers())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        s.Close_All_Flash_Sockets(True)
    End Sub

    Private Function Visitor() As TcpClient
        Dim c As TcpClient = Connect(s.FLASH_TCP_LISTEN_PORT)
        Assert.True(Wait_For(Function() s.Connected.Contains(c.Client.LocalEndPoint.ToString)))
        Return c
    End Function

    <Fact>
    Public Sub Flash_Visitor_Is_Found_By_Key_And_Gets_UTF8_With_One_Zero_Byte()
        Dim c As TcpClient = Visitor()
        Dim key As String = c.Client.LocalEndPoint.ToString
        ' Both lookups must give the very same Socket object, and turning that socket back into
        ' text with the port must reproduce the key.
        Assert.Same(s._get_Soc_by_IP(key), s.get_Soc_by_IP(key))
        Assert.Equal(key, s._get_Socket_IP(s._get_Soc_by_IP(key), True))
        s._send_a_Message(key, "<Server_Message Op=""שלום""/>")
        ' The expected bytes are the UTF-8 text followed by exactly one zero. The ASCII part is 23
        ' bytes and the four Hebrew letters take 2 bytes each, so that is 31 bytes plus the zero,
        ' 32 in all.
        Dim expected As New List(Of Byte)(Text.Encoding.UTF8.GetBytes("<Server_Message Op=""שלום""/>"))
        expected.Add(0)
        Assert.Equal(expected.ToArray(), Read_Until_Zero(c))
    End Sub

    <Fact>
    Public Sub Broadcast_Skips_The_Given_Socket()
        Dim a As TcpClient = Visitor(), b As TcpClient = Visitor()
        Dim a_soc As Socket = s._get_Soc_by_IP(a.Client.LocalEndPoint.ToString)
        ' a_soc is passed as the socket to skip. If the broadcast had reached a, the next
        ' Read_Message(a) would return "<all/>" instead of "<only_a/>".
        s._broadcast_Flash_Message("<all/>", a_soc)
        Assert.Equal("<all/>", Read_Message(b))
        s._send_a_Message(a_soc, "<only_a/>")
        Assert.Equal("<only_a/>", Read_Message(a))
        ' A visitor that connects while a long broadcast to visitors who read nothing runs.
        For n As Integer = 1 To 8
            Visitor()
        Next
        Dim err As Exception = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              ' A string of 20,000,000 "x" characters is
                                              ' 20,000,000 UTF-8 bytes for each visitor, and none
                                              ' of the visitors reads it. Any exception is kept in
                                              ' err, which is read only after Join.
                                              s._broadcast_Flash_Message(New String("x"c, 20000000))
                                          Catch ex As Exception
                                              err = ex
                                          End Try
                                      End Sub)
        t.Start()
        Threading.Thread.Sleep(100)
        ' This connect starts about 100 ms into the broadcast, and Visitor itself asserts that the
        ' new-connection callback arrives while the broadcast runs. Join has no timeout, so a
        ' broadcast that never returns holds the test there.
        Visitor()
        t.Join()
        Assert.Null(err)
    End Sub

    <Fact>
    Public Sub Each_Flash_Message_Is_Heard_And_The_Connection_Read_Again()
        Dim c As TcpClient = Visitor()
        Dim key As String = c.Client.LocalEndPoint.ToString
        ' Each message ends in a zero byte. The second message being heard shows the connection
        ' was read again after the first.
        Send(c, "<Text_Message Text=""a""/>" & Chr(0))
        Assert.True(Wait_For(Function() s.Received.Contains(key & " <Text_Message Text=""a""/>")))
        Send(c, "<Text_Message Text=""b""/>" & Chr(0))
        Assert.True(Wait_For(Function() s.Received.Contains(key & " <Text_Message Text=""b""/>")))
        c.Close()
        ' Once the visitor closes, the server hands on an empty message, which is recorded as the
        ' key followed by a single space.
        Assert.True(Wait_For(Function() s.Received.Contains(key & " ")))
    End Sub

    <Fact>
    Public Sub Asp_Listener_Hands_On_One_Message_Per_Connection()
        For Each msg As String In {"<X OpType=""1""/>", "<X OpType=""2""/>"}
            ' Each message goes on a connection of its own and carries no zero terminator.
            Using c As TcpClient = Connect(s.ASP_TCP_LISTEN_PORT)
                Send(c, msg)
                Assert.True(Wait_For(Function() s.Asp.Contains(msg)))
                ' A Read that returns 0 means the server closed the connection after handing the
                ' message on. A silent server would instead make the Read throw after the 5 s
                ' ReceiveTimeout set by Connect.
                Assert.Equal(0, c.GetStream().Read(New Byte(9) {}, 0, 10))
            End Using
        Next
    End Sub
End Class

Public Class Socket_Client_Tests
    <Fact>
    Public Sub Connect_Announces_The_Manager_And_Rebuilds_Split_Messages()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim router As New TcpListener(Net.IPAddress.Loopback, 0)
        router.Start()
        Dim port As Integer = CType(router.LocalEndpoint, Net.IPEndPoint).Port
        Dim r As New Recording_Client()
        Dim client As New Socket_Client("http://site/sub", "127.0.0.1", port, r, r)
        Try
            Assert.Null(client.Connect_to_FB_Router())
            Using m As TcpClient = router.AcceptTcpClient()
                m.ReceiveTimeout = 5000
                ' The shared keep-alive timer may send its Manager_Is_Alive first.
                Dim buf(999) As Byte, got As String = ""
                While Not got.Contains("<This_Is_Manager_Connection Site=""http://site/sub""/>")
                    got &= Text.Encoding.UTF8.GetString(buf, 0, m.GetStream().Read(buf, 0, 1000))
                End While
                ' The first write holds a whole message A and the start of B. The second write,
                ' sent 300 ms later, finishes B, so B has to be rebuilt across two reads.
                Send(m, "<ROUTER_Message Type=""A""/>" & Chr(0) & "<ROUTER_Message Type=""B"">")
                Threading.Thread.Sleep(300)
                Send(m, "<Text_Message Text=""x""/></ROUTER_Message>" & Chr(0))
                Assert.True(Wait_For(Function() r.Messages.Count = 2))
                ' The expected texts have " />" where the router sent "/>", so the client hands on
                ' a re-serialized form of each message rather than the received bytes.
                Assert.Equal({"<ROUTER_Message Type=""A"" />", "<ROUTER_Message Type=""B""><Text_Message Text=""x"" /></ROUTER_Message>"}, r.Messages.ToArray())
            End Using
            ' The router closed the connection: terminated once, no read armed again.
            Assert.True(Wait_For(Function() r.Terminated > 0))
            Threading.Thread.Sleep(300)
            ' After the first termination, a further 300 ms with the count still at 1 shows no
            ' second read ran on the closed connection.
            Assert.Equal(1, r.Terminated)
        Finally
            ' The client and the router are shut down even when an assert fails.
            client.Close()
            router.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Refused_Connect_Returns_The_Error_Text()
        Dim r As New Recording_Client()
        ' Free_Port gives a port nothing listens on, so the connect is refused and the error text
        ' comes back instead of Nothing.
        Dim client As New Socket_Client("http://site/sub", "127.0.0.1", Free_Port(), r, r)
        Assert.Equal("Failed connecting to PRIBETRO Router", client.Connect_to_FB_Router())
    End Sub
End Class
