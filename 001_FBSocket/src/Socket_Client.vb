' Keeps one TCP connection to a router: it connects, announces itself with a site-tagged XML
' element, then chains asynchronous reads so that only one receive callback runs at a time.
' Incoming text is split on NUL characters and each piece is parsed as XML. Every top-level
' element goes to New_Message_Received, and an incomplete trailing piece is carried into the next
' read. A shared timer sends an alive message every five seconds through Send_Message, which
' swallows any send error.
Imports System.Net.Sockets

Public Class Socket_Client

    Private client As New Net.Sockets.TcpClient

    'hold those
    Public full_site_path, server_ip As String
    Public server_port As Integer
    Public cb As Client_Interface
    Private pi As GUI_Interface

    Sub New(ByVal full_site_path As String, ByVal server_ip As String, ByVal server_port As Integer, _
        ByVal cb As Client_Interface, ByVal pi As GUI_Interface)
        Me.full_site_path = full_site_path
        Me.server_ip = server_ip
        Me.server_port = server_port
        Me.cb = cb
        Me.pi = pi
        ' The timer is Shared, so only the first instance built starts it, and its callback stays
        ' bound to that instance. A due time of 0 fires it at once, even before
        ' Connect_to_FB_Router, and that early send simply fails inside Send_Message's Catch.
        If t Is Nothing Then
            t = New Threading.Timer(AddressOf Send_Im_Alive_to_Router, Nothing, 0, 5000)
        End If
    End Sub

    'Tell the router i'm online, to avoid "sender is offline" to admins
    Private Sub Send_Im_Alive_to_Router(ByVal state As Object)
        Send_Message("<Manager_Is_Alive Site=""" & full_site_path & """/>")
    End Sub
    'timer to send that im online
    Private Shared t As Threading.Timer = Nothing


    Public Function _get_Socket_IP(ByVal soc As Net.Sockets.Socket, Optional ByVal add_port As Boolean = False) As String
        Throw New Exception("_get_Socket_IP in Client mode not implemented yet.")
    End Function
    Public Function _get_Soc_by_IP(ByVal ip_port As String)
        Throw New Exception("_get_Soc_by_IP in Client mode not implemented yet.")
    End Function
    Public Sub _close_Socket(ByVal soc As Net.Sockets.Socket)
        Throw New Exception("close_Socket in Client mode not implemented yet.")
    End Sub

    Public Function Get_Packet_Buffer() As Byte()
        ' VB array bounds are inclusive, so this buffer is 65537 bytes; each read gets a fresh
        ' one, passed as its async state.
        Return New Byte(65536) {}
    End Function

    ' return error text if cant connect, nothing if connection succeeded 
    Public Function Connect_to_FB_Router() As String
        Try
            client.Connect(server_ip, server_port)
        Catch ex As Exception
            ' On failure no identification is sent and no read is armed, and the caller gets the
            ' same text that is printed.
            pi.MyPrint(Nothing, "Failed connecting to PRIBETRO Router", False, False, True) : Return "Failed connecting to PRIBETRO Router"
        End Try
        pi.MyPrint(Nothing, "Connected to PRIBETRO Router.", False, False, True)

        Send_Message("<This_Is_Manager_Connection Site=""" & full_site_path & """/>")
        Dim bytesToRead As Byte() = Get_Packet_Buffer()
        ' Only the first read is armed here; each callback arms the next, so one read is
        ' outstanding at a time.
        client.GetStream().BeginRead(bytesToRead, 0, bytesToRead.Length, AddressOf New_Router_Message_Callback, bytesToRead)

        Return Nothing
    End Function

    Public Sub _wait_for_next_message()
        Dim b As Byte() = Get_Packet_Buffer()
        Dim soc As Socket = client.Client
        soc.BeginReceive(b, 0, b.Length, SocketFlags.None, AddressOf New_Router_Message_Callback, b)
        'http://forums.msdn.microsoft.com/en-US/netfxnetcom/thread/10d665f6-a224-4273-9b15-737f8af9f295/
    End Sub

    Private Sub New_Router_Message_Callback(ByVal ar As IAsyncResult)
        Dim nBytes As Integer = -1
        Try
            ' Any failure here ends the read chain: Connection_Terminated is raised and no further
            ' receive is armed.
            nBytes = client.Client.EndReceive(ar)
        Catch ex As Exception
            pi.MyPrint(Nothing, "Connection with Router was closed. Exiting program.", True, False, True)
            cb.Connection_Terminated()
            Exit Sub
        End Try

        Dim returnBuffer As Byte() = CType(ar.AsyncState, Byte())
        ' The decoder keeps the first bytes of a character split across two reads.
        Dim recChars(utf8_decoder.GetCharCount(returnBuffer, 0, nBytes) - 1) As Char
        utf8_decoder.GetChars(returnBuffer, 0, nBytes, recChars, 0)
        Dim recString As String = New String(recChars)
        ' Zero bytes read means the router closed the connection, so no further read is armed.
        If nBytes = 0 Then
            cb.Connection_Terminated()
            Exit Sub
        ElseIf Str(0) = Chr(0) Then
        Else
            If Last_broken_msg <> "" Then
                recString = Last_broken_msg & recString
                Last_broken_msg = ""
            End If

            ' Messages are NUL-delimited. Example: "<A/>\0<B x=" gives "<A/>", which is delivered,
            ' and "<B x=", which fails to parse and, being last, is kept; a next read of
            ' "\"1\"/>\0" joins it into "<B x="1"/>".
            Dim pieces() As String = recString.Split(Chr(0))

            Dim pieces_length As Integer = pieces.Length
            For i As Integer = 0 To pieces_length - 1
                Dim p As String = pieces(i)
                If p.Trim = "" Then Continue For
                Dim x As Xml.XmlDocument = New Xml.XmlDocument
                Try
                    ' Wrapping in a root element lets a piece holding several sibling elements
                    ' parse as one document.
                    x.LoadXml("<root>" & p & "</root>")
                Catch ex As Exception
                    ' Only the last piece is kept as a possibly incomplete message; an unparseable
                    ' piece earlier in the buffer is dropped.
                    If i = pieces_length - 1 Then
                        Last_broken_msg = p
                        Continue For
                    Else
                        Continue For
                    End If
                End Try
                For Each n As Xml.XmlNode In x.FirstChild
                    cb.New_Message_Received(Nothing, n.OuterXml)
                Next
            Next
        End If
        ' The next read is armed only after every piece is handled, so the stateful decoder and
        ' Last_broken_msg are never used by two callbacks at once.
        _wait_for_next_message()
    End Sub

    Private Last_broken_msg As String = ""
    Private utf8_decoder As Text.Decoder = Text.Encoding.UTF8.GetDecoder()

    Public Sub Send_Message(ByVal msg As String)
        ' The message is sent as plain UTF-8 with no delimiter appended, and nothing is returned,
        ' so the caller cannot tell whether it was sent.
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)

        Try
            client.Client.Send(data)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Close()
        client.Close()
    End Sub
End Class
