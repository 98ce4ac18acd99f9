Imports FB_Socket
Imports System.Net.Sockets
Imports System.Xml

Partial Public Class Router_Socket_Server
    Inherits Socket_Server
    Implements Socket_Connection_Interface, GUI_Interface

    ''''''''''''''''''
    ' Private Variables
    ''''''''''''''''''
    Private rsf As FB_Router_Form

    ''' <summary>
    ''' Per-site record of a connected manager. It holds the socket the manager talks on and the set
    ''' of client ip_port keys that have sent data for the site (the values are Nothing, so the
    ''' Hashtable acts as a set). It also holds the time of the manager's last ping.
    ''' </summary>
    Class Manager_Router_Connection
        Public site As String
        Public manager_router_channel_socket As Socket = Nothing
        Public clients_ip_port_ht As Hashtable = New Hashtable
        ''' <summary>
        ''' Starts at creation time, so a new manager gets the full ping timeout before
        ''' Check_Disconnection drops it.
        ''' </summary>
        Public last_ping As Date = Now

        Public Sub New(ByVal site As String, ByVal manager_router_channel_socket As Socket)
            Me.site = site
            Me.manager_router_channel_socket = manager_router_channel_socket
        End Sub
    End Class

    ''' <summary>
    ''' Held in a field so the periodic check keeps running, since an unreferenced
    ''' System.Threading.Timer can be garbage collected.
    ''' </summary>
    Private t As System.Threading.Timer

    '''''''''''''''
    ' Public Varirable
    '''''''''''''''
    ' Synchronized: socket threads add and remove sites while the timer reads them.
    Public mrc_ht_by_site As Hashtable = Hashtable.Synchronized(New Hashtable)

    ''' <summary>
    ''' Changed with Interlocked from socket and timer threads, then pushed to the display through
    ''' _Update_nManagers and _Update_nSessions.
    ''' </summary>
    Public nManagers As Integer = 0
    Public nSessions As Integer = 0

    ''''''''''''
    ' Constructor
    ''''''''''''
    Public Sub New(ByVal FLASH_TCP_LISTEN_PORT As Integer, ByVal ASP_TCP_LISTEN_PORT As Integer, ByVal TCP_TIMEOUT As Integer, ByVal rsf As FB_Router_Form)
        MyBase.New(FLASH_TCP_LISTEN_PORT, ASP_TCP_LISTEN_PORT, TCP_TIMEOUT)
        Me.rsf = rsf


        ' First check after 10 seconds, then every 5 seconds, on a thread-pool thread.
        t = New System.Threading.Timer(AddressOf Check_Disconnection, Nothing, 10 * 1000, 5 * 1000)
    End Sub

    ''''''''
    ' Inherit
    ''''''''
    Public Sub _MyPrint(ByVal ip_port As String, ByVal str As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean)
        ' BeginInvoke queues the call on the form's UI thread and returns at once, so socket and
        ' timer threads can log without touching the form's controls themselves.
        rsf.BeginInvoke(New InvokeDelegatePrintLog(AddressOf rsf.MyPrint), New Object() {ip_port, str, do_play, is_first_line, has_critic_data})
    End Sub

    Public Sub MySimplePrint(ByVal txt As String, ByVal has_critic_data As Boolean)
        _MyPrint(Nothing, txt, False, False, has_critic_data)
    End Sub

    Public Function start_IP_Servers() As String Implements Socket_Connection_Interface.start_IP_Servers
        Return _start_TCP_Servers()
    End Function

    Public Sub Close_All_Flash_Sockets(ByVal close_server As Boolean) Implements Socket_Connection_Interface.Close_All_Flash_Sockets
        _close_All_Flash_Sockets(close_server)
    End Sub

    Public Function Get_Socket_IP(ByVal soc As Socket, Optional ByVal add_port As Boolean = False) As String Implements Socket_Connection_Interface.Get_Socket_IP
        Return _get_Socket_IP(soc, add_port)
    End Function

    Public Function get_Soc_by_IP(ByVal ip_port As String) As Socket Implements Socket_Connection_Interface.get_Soc_by_IP
        Return _get_Soc_by_IP(ip_port)
    End Function

    Public Sub close_Socket(ByVal soc As Socket) Implements Socket_Connection_Interface.close_Socket
        _close_Socket(soc)
    End Sub

    Public Sub wait_for_next_Flash_data(ByVal ip_port As String) Implements Socket_Connection_Interface.wait_for_next_Flash_data
        _wait_for_next_Flash_data(ip_port)
    End Sub

    Public Sub Close_Flash_Connection(ByVal site As String, ByVal ip_port As String) Implements Socket_Connection_Interface.Close_Flash_Connection
        Dim soc As Socket = _get_Soc_by_IP(ip_port)
        If soc IsNot Nothing Then
            _close_Socket(soc)
        End If
    End Sub

    '''''''''''''''''''''''''
    ' GUI interface
    '''''''''''''''''''''''''
    Public Sub MyPrint(ByVal ip_port As String, ByVal str As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) Implements FB_Socket.GUI_Interface.MyPrint, FB_Socket.Socket_Connection_Interface.sci_MyPrint
        ' Calls the form directly on the caller's thread, unlike _MyPrint, which marshals the call
        ' through BeginInvoke.
        rsf.MyPrint(ip_port, str, do_play, is_first_line, has_critic_data)
    End Sub

    ''''''''''''
    ' Manage new
    ' incoming connections
    ''''''''''''
    Public Function get_mrc_by_IP(ByVal ip_port) As Manager_Router_Connection
        ' Compares by reference with each manager's socket, so only the manager whose channel is
        ' the socket registered for ip_port matches.
        Dim soc As Socket = get_Soc_by_IP(ip_port)

        ' Iterates a shallow copy, so sites added or removed by other threads during the loop do
        ' not break the enumeration.
        For Each mrc As Manager_Router_Connection In CType(mrc_ht_by_site.Clone(), Hashtable).Values
            If mrc.manager_router_channel_socket Is soc Then
                Return mrc
            End If
        Next

        Return Nothing
    End Function

    Public Function get_mrc_by_client_IP(ByVal ip_port) As Manager_Router_Connection
        For Each mrc As Manager_Router_Connection In CType(mrc_ht_by_site.Clone(), Hashtable).Values
            ' A client belongs to a site only after its first forwarded data has added it to that
            ' site's table. The first match found is returned.
            If mrc.clients_ip_port_ht.Contains(ip_port) Then
                Return mrc
            End If
        Next

        Return Nothing
    End Function

    Public Function get_mrc_by_Site(ByVal site) As Manager_Router_Connection
        ' The Hashtable indexer returns Nothing for an unknown site, so callers get Nothing rather
        ' than an exception.
        Return CType(mrc_ht_by_site(site), Manager_Router_Connection)
    End Function

    ''''''''''''
    ' Handle new
    ' incoming connections
    ''''''''''''
    Public Sub handle_Flash_New_Connect(ByVal ip_port As String) Implements Socket_Connection_Interface.handle_Flash_New_Connect

    End Sub

    ''' <summary>
    ''' Tears down one site. The socket is closed, ignoring errors, and set to Nothing first, so
    ''' _send_a_Message_to_Manager reports the manager as absent from then on. Then each client of
    ''' the site is closed, the manager count drops, the site leaves the table, and the session
    ''' count falls by the site's client count.
    ''' </summary>
    Private Sub Disconnect_Site(ByVal mrc As Manager_Router_Connection)
        Try
            mrc.manager_router_channel_socket.Close()
        Catch ex As Exception
        End Try

        mrc.manager_router_channel_socket = Nothing

        ' Close client sockets
        For Each ip_port As String In mrc.clients_ip_port_ht.Keys
            Close_Flash_Connection(mrc.site, ip_port)
        Next

        Threading.Interlocked.Decrement(nManagers)
        _Update_nManagers(nManagers)

        mrc_ht_by_site.Remove(mrc.site)

        ' Only this site's sessions end.
        Threading.Interlocked.Add(nSessions, -mrc.clients_ip_port_ht.Count)
        _Update_nSessions(nSessions)
    End Sub

    Private Sub Check_Disconnection(ByVal state As Object)
        Dim timeout_s As Integer = 60 * 10
        Dim now_time As Date = Now
        Dim remove_ht As Hashtable = New Hashtable

        ' Stale managers are collected from a snapshot first and disconnected afterwards, because
        ' Disconnect_Site removes entries from mrc_ht_by_site.
        For Each mrc As Manager_Router_Connection In CType(mrc_ht_by_site.Clone(), Hashtable).Values
            ' Example: with timeout_s at 600, a manager whose last ping was at 12:00:00 is dropped
            ' on the first 5-second tick after 12:10:00.
            If mrc.last_ping.AddSeconds(timeout_s) < now_time Then
                remove_ht.Add(mrc, Nothing)
            End If
        Next

        For Each mrc As Manager_Router_Connection In remove_ht.Keys
            MySimplePrint("Manager of " & mrc.site & " disconnected." & ControlChars.NewLine & _
                    "reason: ping " & timeout_s & " sec. timeout.", True)

            Disconnect_Site(mrc)
        Next
    End Sub

    ''''''''''''
    ' Handle Flash
    ' Data received
    ''''''''''''
    Private nRxPktFrmManagers As Integer = 0
    Private nRxPktFrmClients As Integer = 0

    Public Delegate Sub InvokeDelegate_Update_nRxPktFrmManagers(ByVal n As Integer)
    Public Delegate Sub InvokeDelegate_Update_nRxPktFrmClients(ByVal n As Integer)

    ''' <summary>
    ''' Routes one parsed element. Apart from policy requests, the Site attribute picks the site. If
    ''' the sender is that site's registered manager socket, the element is a command. Otherwise it
    ''' comes from a client, or from a manager announcing itself, and client data is forwarded to
    ''' the site's manager.
    ''' </summary>
    Private Sub handle_xml(ByVal e As XmlElement, ByVal ip_port As String)
        ' Flash clients ask for a socket policy first. The reply allows any domain and port, and
        ' the connection is closed after sending because that exchange ends there.
        If (e.Name = "policy-file-request") Then
            Dim policy_file As String = _
                "<cross-domain-policy>" & _
                " <allow-access-from domain=""*"" to-ports=""*"" /> " & _
                "</cross-domain-policy>"

            ' Send a policy file to client
            _send_a_Message(ip_port, policy_file)
            MySimplePrint("policy-file sent to client from " & ip_port, True)

            _close_Flash_Socket(ip_port)
            Return
        End If

        ' Reading Value throws if the element has no Site attribute.
        Dim site As String = e.Attributes("Site").Value
        Dim mrc As Manager_Router_Connection = get_mrc_by_Site(site)
        ' The comparison includes the port, so only the exact manager channel counts, not another
        ' connection from the same host.
        If mrc IsNot Nothing AndAlso ip_port = Get_Socket_IP(mrc.manager_router_channel_socket, True) Then
            If e.Name = "Manager_Is_Alive" Then
                mrc.last_ping = Now
                Return
            End If

            ' Commands other than Manager_Is_Alive need a Type attribute. FLASH_MESSAGE sends the
            ' inner XML to the single client named by IP_PORT, BROADCAST_FLASH_MESSAGE sends it to
            ' each client of this site, and any other type throws.
            Dim type As String = e.Attributes("Type").Value
            Select Case type
                Case "FLASH_MESSAGE"
                    _send_a_Message( _
                        e.Attributes("IP_PORT").Value, _
                        e.InnerXml)

                Case "BROADCAST_FLASH_MESSAGE"
                    For Each ip_port_ As String In mrc.clients_ip_port_ht.Keys
                        _send_a_Message( _
                            ip_port_, _
                            e.InnerXml)
                    Next

                Case Else
                    Throw New Exception("Unhandled msg type: " & type)

            End Select
        Else
            Select Case e.Name
                Case "This_Is_Client_Connection"
                    ' Tells the manager that a client arrived. Nothing from
                    ' _send_a_Message_to_Manager means the send went through.
                    Dim site_reply As String = _
                        _send_a_Message_to_Manager( _
                            site, _
                            "<ROUTER_Message " & _
                            "Type=""NEW_FLASH_CONNECTION"" " & _
                            "IP_PORT=""" & ip_port & """ " & _
                            "/>")

                    If site_reply Is Nothing Then
                        ' After the session is counted, control falls through to forward this
                        ' element to the manager as FLASH_DATA.
                        Threading.Interlocked.Increment(nSessions)
                        _Update_nSessions(nSessions)
                    Else
                        Close_Flash_Connection(site, ip_port)
                        MySimplePrint("Rejected Client connection from " & ip_port & " because Manager of site " & site & " is absent.", False)
                        Return
                    End If

                Case "Flash_Cookie"
                    ' Waits half a second, then falls through to forwarding like any other client
                    ' data.
                    System.Threading.Thread.Sleep(500)

                Case "This_Is_Manager_Connection"
                    ' One manager per site. A second announcement is closed, and the current
                    ' manager receives FLASH_CONNECTION_TERMINATED with the rejected ip_port.
                    If mrc_ht_by_site.Contains(site) Then
                        MySimplePrint("Manager already connected on site " & site & ". New Connection rejected.", True)
                        Close_Flash_Connection(site, ip_port)
                        _send_a_Message_to_Manager( _
                            site, _
                            "<ROUTER_Message " & _
                            "Type=""FLASH_CONNECTION_TERMINATED"" " & _
                            "IP_PORT=""" & ip_port & """ " & _
                            "reason=""client-disconnected""" & _
                            "/>")
                        Return
                    End If

                    ' The socket is looked up by ip_port so that later commands from it pass the
                    ' sender check above.
                    Dim manager_router_channel_socket As Socket = get_Soc_by_IP(ip_port)
                    mrc = New Manager_Router_Connection(site, manager_router_channel_socket)

                    MySimplePrint("Manager detected from " & ip_port & " Site is " & mrc.site, True)
                    If mrc_ht_by_site.Contains(site) Then
                        MySimplePrint("Previouse Manager connection from " & mrc_ht_by_site(site) & " is removed." & " Site is " & mrc.site, True)
                        mrc_ht_by_site.Remove(site)
                    End If

                    mrc_ht_by_site.Add(site, mrc)

                    Threading.Interlocked.Increment(nManagers)
                    _Update_nManagers(nManagers)
                    Return
            End Select

            ' Client data for a site without a registered manager stops here.
            If mrc Is Nothing Then Return

            Dim str As String = e.InnerXml

            ' Records the client on its first data, so broadcasts reach it and Disconnect_Site
            ' closes it.
            If Not mrc.clients_ip_port_ht.Contains(ip_port) Then
                mrc.clients_ip_port_ht.Add(ip_port, Nothing)
            End If

            ' Wraps the whole element, tags included, with the sender's ip_port so the manager
            ' knows which client sent it.
            Dim error_string As String = _send_a_Message_to_Manager( _
                            mrc.site, _
                            "<ROUTER_Message " & _
                            "Type=""FLASH_DATA"" " & _
                            "IP_PORT=""" & ip_port & """>" & e.OuterXml & "</ROUTER_Message>")
            If error_string IsNot Nothing Then
                MySimplePrint("Cannot send Flash message, " & error_string, True)
                Return
            End If

            ' Only non-empty content is logged; empty elements have already been forwarded.
            If str <> "" Then
                MySimplePrint("Transferred Flash msg (" & ip_port & "): " & str, True)
            End If
        End If
    End Sub

    Private Last_broken_single_flash_msg As String = ""
    ' What each connection sent that does not parse yet, by its ip_port.
    Private Last_broken_flash_wraped_xml_msg As Hashtable = Hashtable.Synchronized(New Hashtable)
    Private null_ba As Byte() = New Byte() {0}

    Public Sub handle_Flash_Data_Received( _
                ByVal ip_port As String, _
                ByVal msg As String, _
                ByRef done_wait_for_next As Boolean) _
                Implements Socket_Connection_Interface.handle_Flash_Data_Received
        Dim xml_doc As Xml.XmlDocument = New XmlDocument
        ' A null ip_port shares the empty-string key. A missing key reads as Nothing, which
        ' concatenates as an empty string.
        Dim key As String = If(ip_port, "")
        ' Prepends whatever this connection left unparsed before, and wraps the result so that
        ' several top-level elements in one read parse as a single document.
        Dim wraped_msg As String = "<root>" & Last_broken_flash_wraped_xml_msg(key) & msg & "</root>"
        Try
            xml_doc.LoadXml(wraped_msg)
        Catch ex As XmlException
            ' Failed to parse the XML, probably the message is broken because of buffer overflow or network problem
            ' Data cut short fails where the wrapper's closing tag begins, and is kept for the next
            ' read; data malformed before that is dropped.
            Dim lines() As String = wraped_msg.Split(ControlChars.Lf)
            ' Input cut short fails only when the parser reaches the wrapper's closing tag at the
            ' end of the last line (XmlException line numbers are 1-based). Example: for one line
            ' of 24 characters ending in </root>, the threshold is 24 minus 7, which is 17. An
            ' error at column 18 to 24 keeps msg for the next read, while an earlier error clears
            ' the buffer.
            If ex.LineNumber = lines.Length AndAlso ex.LinePosition > lines(lines.Length - 1).Length - "</root>".Length Then
                Last_broken_flash_wraped_xml_msg(key) &= msg
            Else
                Last_broken_flash_wraped_xml_msg.Remove(key)
            End If
            ' Either way this read gave nothing to handle, so more data is requested here, and
            ' done_wait_for_next tells the caller that the request is already made.
            wait_for_next_Flash_data(ip_port)
            done_wait_for_next = True
            Return
        End Try

        Last_broken_flash_wraped_xml_msg.Remove(key)
        ' The document's only child is the root wrapper, so this loop runs once and passes the
        ' joined inner XML of all fragments on.
        For Each xml_e As XmlElement In xml_doc.ChildNodes
            Dim xml_e_str As String = xml_e.InnerXml
            ' In VB, comparing a String with Nothing is true for both null and empty, so empty
            ' content from a connection without an ip_port is skipped.
            If xml_e_str = Nothing AndAlso ip_port = Nothing Then
            Else
                handle_single_Flash_Data_Received(ip_port, xml_e_str, done_wait_for_next)
            End If
        Next
    End Sub

    Public Sub send_a_Message_to_Flash(ByVal site As String, ByVal ip_port As String, ByVal msg As String) Implements Socket_Connection_Interface.send_a_Message_to_Flash
        Throw New Exception("send_a_Message_to_Flash + ip_port should not be called at Manager side.")
    End Sub

    Public Sub send_a_Message_to_Flash(ByVal nothing_soc As Socket, ByVal msg As String) Implements Socket_Connection_Interface.send_a_Message_to_Flash
        Throw New Exception("this send_a_Message_to_Flash is unimplemented.")
    End Sub

    ''''''''
    ' Internal
    ''''''''
    Public Sub broadcast_Flash_Message(ByVal Site As String, ByVal msg As String) Implements Socket_Connection_Interface.broadcast_Flash_Message
        ' The site must be registered; an unknown site gives Nothing, and the field access then
        ' throws.
        Dim mrc As Manager_Router_Connection = get_mrc_by_Site(Site)
        _broadcast_Flash_Message(msg, mrc.manager_router_channel_socket)
    End Sub

    ''' <summary>
    ''' Returns Nothing on success, as handle_xml reads it, or an error text. A site that is unknown
    ''' or already disconnected gets the absent-manager text without any send.
    ''' </summary>
    Public Function _send_a_Message_to_Manager(ByVal site As String, ByVal msg As String) As String
        Dim mrc As Manager_Router_Connection = get_mrc_by_Site(site)
        If mrc IsNot Nothing AndAlso mrc.manager_router_channel_socket IsNot Nothing Then
            Return _send_a_Message(mrc.manager_router_channel_socket, msg)
        Else
            Return "Manager is absent for Site " & site
        End If
    End Function

    Public Delegate Sub InvokeDelegatePrintLog(ByVal ip_port As String, ByVal str As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean)
    Public Delegate Sub InvokeDelegateSet_Update_nManagers(ByVal n As Integer)
    Public Delegate Sub InvokeDelegateUpdate_nSessions(ByVal val As Integer)
End Class
