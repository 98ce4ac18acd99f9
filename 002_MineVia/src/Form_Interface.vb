Partial Public Class Form_Interface
    Implements FB_Socket.GUI_Interface

    Private sci As FB_Socket.Socket_Connection_Interface
    Private f As Manager_Main_Form

    Sub New(ByVal sci As FB_Socket.Socket_Connection_Interface, ByVal f As Manager_Main_Form)
        Me.f = f
        Me.sci = sci
    End Sub

    ''' <summary>
    ''' Adds a tab for the new connection, titled with the IP part of ip_port, then waits for its
    ''' Tab_Info to appear in Manager_Main_Form.ht_by_ip_port so it can make it blink green. The
    ''' connection is logged twice, once to the general log (Nothing as ip_port) and once with a
    ''' timestamp to the connection's own channel, and a new-connection sound is played.
    ''' </summary>
    Sub handle_Flash_New_Connect(ByVal ip_port As String)

        '   add connection
        Dim NickName As String = ip_port.Split(":")(0)
        Me.add_Tab(ip_port, NickName)

        ' After its timeout, wait_for_TabInfo returns Nothing, so the blink is skipped. A tab
        ' already marked closed is also left alone.
        Dim ti As Tab_Info = wait_for_TabInfo(ip_port)
        If (Not ti Is Nothing AndAlso Not ti.closed) Then
            ti.green_blick = True
        End If

        Me.sci.sci_MyPrint(Nothing, "Client Connected from " & ip_port, False, False, True)

        Me.sci.sci_MyPrint(ip_port, "Connected from " & ip_port & " on " & Utils.CurDateTimeString(), False, False, True)

        PlaySound(Sound_Notifier.Type.NewConnection, True)
    End Sub

    ''' <summary>
    ''' Polls get_Tab_by_ip_port once every 100 ms until a tab is found. The counter starts at 200,
    ''' so there are at most 200 lookups, about 20 seconds, before it returns Nothing. Only an
    ''' ip_port string is accepted; a Socket argument raises an exception.
    ''' </summary>
    Function wait_for_TabInfo(ByVal par As Object) As Tab_Info

        Dim LOOSE_CONNECTION_WAIT_TIMEOUT As Integer = 200      '   20 sec.

        While True
            Dim ti As Tab_Info
            If TypeOf par Is System.Net.Sockets.Socket Then
                Throw New Exception("Obsolete. should not call here!")
            Else
                Dim ip_port As String = par
                ti = get_Tab_by_ip_port(ip_port)
            End If

            If Not ti Is Nothing Then
                Return ti
            End If

            System.Threading.Thread.Sleep(100)

            ' The counter is decremented after each sleep and tested for exactly zero, so the
            ' 200th failed lookup ends the loop.
            LOOSE_CONNECTION_WAIT_TIMEOUT -= 1
            If LOOSE_CONNECTION_WAIT_TIMEOUT = 0 Then
                Exit While
            End If
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' A plain indexer lookup on the shared table, with no retry. Callers that need to wait for a
    ''' tab wrap it in their own loop.
    ''' </summary>
    Private Function get_Tab_by_ip_port(ByVal ip_port As String) As Tab_Info
        Return Manager_Main_Form.ht_by_ip_port(ip_port)
    End Function
    ''' <summary>
    ''' Sets done_wait_for_next first, so the caller gets the flag even on the early exits below. It
    ''' then chooses among three cases: a disconnect for empty data, a cross-domain policy reply, or
    ''' XML dispatched on the name of its first node.
    ''' </summary>
    Sub handle_Flash_Data_Received(ByVal ip_port As String, ByVal strReturnData As String, ByRef done_wait_for_next As Boolean)

        ' Only a connection that has ended (no data, or the policy file sent) is not read again.
        done_wait_for_next = strReturnData.Trim(Chr(0)) = "" OrElse strReturnData.Contains("policy-file-request")

        If ip_port Is Nothing Then Exit Sub     '   may be a reminder

        Dim ip As String = ip_port.Split(":")(0)

        Try
            ' Only an empty string or a single Chr(0) counts as a disconnect here. Input such as
            ' two NUL characters sets the flag through the Trim above but falls through to the XML
            ' parse, which fails and is logged.
            If strReturnData.Length = 0 OrElse ( _
                       (strReturnData.Length = 1 AndAlso strReturnData(0) = Chr(0))) Then
                Dim NickName As String = Nickname_DB.get_Nickname_by_ip_port(ip_port)
                Try
                    ' Errors while closing are swallowed, so the termination is still reported to
                    ' the main form below.
                    sci.close_Socket(sci.get_Soc_by_IP(ip_port))
                Catch ex As Exception
                End Try

                Me.f.handle_Flash_Connection_Terminated(ip_port, "client-disconnected")
                Exit Sub
            ElseIf strReturnData.Contains("policy-file-request") Then   '   handled by native MineVia (no listener so far)
                ' The Flash socket policy reply, sent because the client asked with
                ' "policy-file-request".
                Dim msg As String = "<cross-domain-policy> <allow-access-from domain=""*"" to-ports=""*"" /> </cross-domain-policy>"

                Try
                    sci.send_a_Message_to_Flash(Manager_Main_Form.FULL_SITE_PATH, ip_port, msg)
                    sci.sci_MyPrint(Nothing, "policy-file sent to " & ip, False, False, False)
                Catch ex As Exception
                End Try

                ' done_wait_for_next is already True for this input, so after the reply the
                ' connection is reported terminated and not read again.
                Me.handle_Flash_Connection_Terminated(ip_port, "policy-file sent")
            Else
                Dim xml As New System.Xml.XmlDocument
                ' With no resolver, DTDs or external entities named in client text are not fetched
                ' during parsing.
                xml.XmlResolver = Nothing
                Try
                    ' Text that does not parse is logged with its raw content and dropped; nothing
                    ' is sent back.
                    xml.Load(New System.IO.StringReader(strReturnData))
                Catch ex As Exception
                    sci.sci_MyPrint(Nothing, "Exception in handle_Flash_Data_Received, got: '" & strReturnData & "'", True, False, True)
                    Exit Sub
                End Try
                Select Case xml.FirstChild.Name
                    Case "Flash_Cookie"
                        ' The root must carry an Id attribute. Without it, .Value fails on
                        ' Nothing, and that exception leaves this method, since only
                        ' ObjectDisposedException is caught below.
                        Dim flash_cookie As String = xml.FirstChild.Attributes("Id").Value
                        If flash_cookie = "" Then

                            ' An empty Id means the client has no cookie yet. A new one, SUB_SITE,
                            ' a dash, then a GUID, is sent in a Type 4 Server_Message. This branch
                            ' touches neither the tab nor the database.
                            flash_cookie = Manager_Main_Form.SUB_SITE & "-" & System.Guid.NewGuid().ToString
                            sci.send_a_Message_to_Flash(Manager_Main_Form.FULL_SITE_PATH, ip_port, "<Server_Message Type=""4"" Flash_Cookie=""" & flash_cookie & """ />")
                            sci.sci_MyPrint(Nothing, "Sent to Flash Flash_Cookie = " & flash_cookie, True, False, False)   '   not critical
                        Else
                            sci.sci_MyPrint(Nothing, "Flash channel received: (" & ip_port & ") Flash_Cookie = " & flash_cookie, False, False, False)

                            Dim ti As Tab_Info = Nothing
                            ' Both a thrown lookup and a Nothing tab (which fails at
                            ' ti.flash_cookie) lead to a retry. Trace: ttw runs 10 down to -1 over
                            ' 11 sleeps of 100 ms, and the 12th failure throws. The wait is about
                            ' 1.1 seconds.
                            Dim ttw = 10    '   loose connection
                            While True
                                Try
                                    ti = get_Tab_by_ip_port(ip_port)   '   now TabInfo should have been added
                                    ti.flash_cookie = flash_cookie      '   just mark, in get_Nickname_by_flash_cookie we have correct one
                                    Exit While
                                Catch ex As Exception
                                    If ttw < 0 Then Throw New Exception("should be enough waiting.")
                                    System.Threading.Thread.Sleep(100)
                                    ttw -= 1
                                End Try
                            End While

                            '       check if this cookie is already saved in the Data base:
                            Dim fdb As New Nickname_DB
                            ' If this cookie already has a nickname in the database, the tab is
                            ' renamed and the greeting is personal.
                            Dim nickname = fdb.get_Nickname_by_flash_cookie(flash_cookie, 0)
                            Dim msg As String
                            If Not nickname Is Nothing Then
                                '       CERTAIN GENDER. (by name of db) 
                                change_Tab_Title(ti, nickname, flash_cookie)
                                sci.sci_MyPrint(Nothing, "Channel " & ti.ip_port & " identified as " & nickname & " by Flash Cookie Message.", False, False, True)

                                Dim is_male = Nickname_DB.Is_Male_by_Nickname(nickname)
                                ' The greeting is a welcome-back line with the nickname; the else
                                ' branch sends a general welcome. Both go out as an
                                ' "Operation.Message" server message.
                                msg = "שלום " & nickname & " ברוך שובך"
                            Else
                                msg = "שלום וברוכים הבאים"
                            End If
                            sci.send_a_Message_to_Flash(Manager_Main_Form.FULL_SITE_PATH, ip_port, _
                                                        Manager_Main_Form.create_Server_Message("Operation.Message", "OperationMessage", msg, ""))
                            sci.sci_MyPrint(ip_port, "Sent BlueMsg: " & msg, False, False, True)
                            '       ** SO UNBLOCK BLUE BUTTONS!!
                            Nickname_DB.handle_Received_Cookie(ip, "", flash_cookie, nickname)
                        End If

                    Case "Ping_and_Info"
                        ' A ping only refreshes last_ping and clears force_sent on the tab. No
                        ' reply is sent, and a ping for an unknown tab is ignored.
                        Dim ti As Tab_Info = get_Tab_by_ip_port(ip_port)
                        If Not ti Is Nothing Then
                            ti.last_ping = Now
                            ti.force_sent = False
                        End If
                    Case "This_Is_Client_Connection"
                        ' Answers the client's announcement with a Type 2 You_Are_Connected
                        ' message.
                        sci.send_a_Message_to_Flash(Manager_Main_Form.FULL_SITE_PATH, ip_port, "<Server_Message Type=""2"" Op=""You_Are_Connected"" />")

                    Case Else
                        ' Any other root name is treated as a chat message and must carry a Text
                        ' attribute.
                        Dim text As String = xml.FirstChild.Attributes("Text").Value
                        sci.sci_MyPrint(ip_port, "RxMsg: " & text, True, False, True)
                        Dim ti As Tab_Info = get_Tab_by_ip_port(ip_port)
                        ' The operator may have closed the tab while the visitor stays connected.
                        If ti IsNot Nothing Then
                            ti.green_blick = True
                            ti.has_unread_message = True
                        End If
                End Select
            End If
        Catch ex As System.ObjectDisposedException      '   this happens when destroying socket
            ' Only ObjectDisposedException is rewrapped, as a plain Exception; other exceptions
            ' leave unchanged.
            Throw New Exception("in handle_Flash_Data_Received: Socket has been closed.")
        End Try

    End Sub

    ''' <summary>
    ''' A linear scan over every open tab, returning the first whose flash_cookie matches.
    ''' </summary>
    Public Shared Function get_Tab_by_flash_cookie(ByVal flash_cookie As String) As Tab_Info

        ' No cookie (Nothing equals "" here) matches no tab, not the first tab without one.
        For Each tab_i As Tab_Info In Manager_Main_Form.ht_by_ip_port.Values
            If flash_cookie <> "" AndAlso flash_cookie = tab_i.flash_cookie Then Return tab_i
        Next

        '   else:
        Return Nothing
    End Function

    '       case asp_cookie:
    Public Shared Function get_Tab_by_asp_cookie(ByVal asp_cookie As String) As Tab_Info
        '   first try by tab_i.asp_cookie:
        For Each tab_i As Tab_Info In Manager_Main_Form.ht_by_ip_port.Values
            If asp_cookie = tab_i.asp_cookie Then Return tab_i
        Next

        '   try via database:

        Dim flash_cookie = Nickname_DB.get_flash_cookie_by_asp_cookie(asp_cookie)
        Return get_Tab_by_flash_cookie(flash_cookie)
    End Function


    ''' <summary>
    ''' Parses one message from the ASP channel. The root must carry IP, Site, OpType and Cookie_Id;
    ''' a missing one makes .Value fail on Nothing. OpType "1" is a link click, "2" is a user
    ''' profile, and other values are ignored.
    ''' </summary>
    Sub handle_Asp_Data_Received(ByVal data_str As String)

        Dim xml As New System.Xml.XmlDocument
        xml.XmlResolver = Nothing
        Try
            xml.Load(New System.IO.StringReader(data_str))
        Catch ex As Exception
            sci.sci_MyPrint(Nothing, "Warning: got invalid msg: " & data_str, True, False, True)
            Exit Sub
        End Try

        '       xml get:
        Dim attributes = xml.FirstChild.Attributes
        Dim ip As String = attributes("IP").Value
        Dim site = attributes("Site").Value
        Dim OpType As String = attributes("OpType").Value
        Dim asp_cookie = attributes("Cookie_Id").Value

        ' OpType is compared as text, so only exactly "1" or "2" is handled.
        Select Case OpType
            Case "1"
                Dim link = attributes("Link").Value
                Dim args = attributes("Args").Value

                ' A Link of "Flash_Cookie" means Args holds the browser's Flash cookie, which ties
                ' this ASP session to a Flash connection.
                If link = "Flash_Cookie" Then

                    '   update database:
                    Dim flash_cookie = args
                    Dim nickname = Nickname_DB.get_Nickname_by_Cookie(asp_cookie, flash_cookie, 0)
                    sci.sci_MyPrint(Nothing, "ASP channel received Flash_Cookie: " & flash_cookie & " (Asp:" & asp_cookie & ", IP:" & ip & ")", False, False, False)
                    ' The database is updated before the tab search, so the cookie link is kept
                    ' even if no tab turns up.
                    Nickname_DB.handle_Received_Cookie(ip, asp_cookie, flash_cookie, nickname)


                    Dim ti As Tab_Info = Nothing
                    ' Waits for the Flash channel to store this cookie on its tab in
                    ' handle_Flash_Data_Received. That is at most 100 sleeps of 100 ms, about 10
                    ' seconds, with 101 lookups.
                    Dim ttw = 100    '   give it a time for Flash to send flash_cookie, so wating approximately 10 sec :)
                    While True
                        ti = get_Tab_by_flash_cookie(flash_cookie)
                        If ti Is Nothing AndAlso ttw > 0 Then
                            System.Threading.Thread.Sleep(100)
                            ttw -= 1
                        Else
                            Exit While
                        End If
                    End While

                    If ti Is Nothing Then Exit Sub

                    If Not nickname Is Nothing Then
                        change_Tab_Title(ti, nickname, Nothing)
                        sci.sci_MyPrint(Nothing, "Channel " & ti.ip_port & " identified as " & nickname & " by Asp Flash_Cookie Message.", False, False, True)
                    End If
                    ' Storing the ASP cookie on the tab lets later clicks be matched by
                    ' get_Tab_by_asp_cookie without the database.
                    ti.asp_cookie = asp_cookie     '     so printout will show

                Else
                    Dim nickname As String = Nickname_DB.get_Nickname_by_asp_cookie(asp_cookie, 0)

                    ' The link and its args form one line: link "Products" with args "id=5" gives
                    ' "Products {id=5}", and empty args give just "Products".
                    Dim Message = link & IIf(args = "", "", " {" & args & "}")
                    Dim ti As Tab_Info = get_Tab_by_asp_cookie(asp_cookie)

                    If Not ti Is Nothing Then
                        If Not nickname Is Nothing Then
                            ' The bare IP is the title handle_Flash_New_Connect gives a tab.
                            ' assign_Nickname still runs when the tab was already renamed.
                            If ti.tab.Text = ip Then     '   i.e. tab not switched to real name
                                change_Tab_Title(ti, nickname, Nothing)
                                sci.sci_MyPrint(Nothing, "Channel " & ti.ip_port & " identified as " & nickname & " by Asp Click Message Cookie.", False, False, True)
                                ti.asp_cookie = asp_cookie     '     so printout will show
                            End If
                            Nickname_DB.assign_Nickname(nickname, ip, asp_cookie, ti.flash_cookie)
                        End If

                        ' The last flag is False only for a click whose message is exactly the
                        ' home-page label, so that click is logged without the critical-data mark.
                        sci.sci_MyPrint(ti.ip_port, "RxClick: " & Message, True, False, Message <> "דף הבית")
                        ti.green_blick = True
                    Else
                        ' With no tab, the click goes to the general log under the nickname if
                        ' known, otherwise the IP.
                        sci.sci_MyPrint(Nothing, "RxClick from " & IIf(nickname Is Nothing, ip, nickname) & ": " & Message, True, False, True)
                    End If

                    '   update database:
                    Nickname_DB.handle_Received_Cookie(ip, asp_cookie, "", nickname)
                End If

            Case "2"
                ' Every profile attribute must be present, since each .Value fails on a missing
                ' one.
                Dim user_name = attributes("UserName").Value
                Dim first_name = attributes("FirstName").Value
                Dim last_name = attributes("LastName").Value
                Dim gender = attributes("Gender").Value
                Dim living_area = attributes("LivingArea").Value
                Dim belief_status = attributes("BelifStatus").Value
                Dim occupation = attributes("Occupation").Value
                Dim hobbies = attributes("Hobbies").Value
                Dim marital_status = attributes("MaritalStatus").Value
                Dim age As Object = attributes("Age").Value
                ' An empty Age becomes -1, while "34" becomes 34. A non-numeric value makes CInt
                ' throw.
                age = CInt(IIf(age = "", -1, age))
                Dim email = attributes("Email").Value

                Dim ti As Tab_Info = get_Tab_by_asp_cookie(asp_cookie)
                If Not ti Is Nothing Then ti.green_blick = True

                ' The profile is printed to the tab's channel when a tab matches the ASP cookie,
                ' otherwise to the general log.
                sci.sci_MyPrint(If(ti Is Nothing, Nothing, ti.ip_port), _
                                "RxInfo from " & ip & ":" & vbCrLf & _
                                " user_name=" & user_name & vbCrLf & _
                                " first_name=" & first_name & vbCrLf & _
                                " last_name=" & last_name & vbCrLf & _
                                " gender=" & gender & vbCrLf & _
                                " living_area=" & living_area & vbCrLf & _
                                " belief_status=" & belief_status & vbCrLf & _
                                " ocupation=" & occupation & vbCrLf & _
                                " hobbies=" & hobbies & vbCrLf & _
                                " marital_status=" & marital_status & vbCrLf & _
                                " age=" & age & vbCrLf & _
                                " email=" & email, True, False, True)


        End Select
    End Sub


#Region "GUI Interface Invocation"
    'The Invoke Delegates
    Public Delegate Sub InvokeDelegatePrintOut(ByVal ip_port As String, ByVal str As String, ByVal do_play As Boolean, _
                            ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean)

    ''' <summary>
    ''' The parameter lists of these delegates match the calls made above to MyPrint,
    ''' handle_Flash_Connection_Terminated, change_Tab_Title, PlaySound and add_Tab.
    ''' </summary>
    Public Delegate Sub InvokeDelegateConnectionTerminated(ByVal ip_port As String, ByVal reason As String)
    Public Delegate Sub InvokeDelegateChangeTabTitle(ByVal ti As Tab_Info, ByVal nickname As String, ByVal flash_cookie As String)
    Public Delegate Sub InvokeDelegatePlaySound(ByVal type As Sound_Notifier.Type, ByVal play As Boolean)
    Public Delegate Sub InvokeDelegateAddTab(ByVal ip_port As String, ByVal Nickname As String)

#End Region


End Class
