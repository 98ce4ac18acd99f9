''' <summary>
''' The form is the manager's window. When it is shown it reads an ini file, builds one shared
''' connection object in server or client mode, and reports the start to a web service on a
''' background thread. Router XML arriving through New_Message_Received is handed to that object.
''' Each remote ip_port gets a tab with a read-only text box, and every tab is kept in two
''' hashtables (ht_by_ip_port for live tabs, ht_by_tab for all tabs), which the open and close paths
''' must keep in step. Operator buttons build Server_Message XML, send it through Send_String to
''' everyone or to the selected tab, and echo it through PrintOut, which also writes the log file
''' and plays sounds. Owner-drawn tab headers blink using blink_state and the counters on each
''' Tab_Info.
''' </summary>
Public Class Manager_Main_Form
    Implements FB_Socket.GUI_Interface
    Implements FB_Socket.Client_Interface


    ''''''''''''''''''''''' Configurations  ''''''''''''''''''''''''''''''''
    Dim Shutting_Down As Boolean = False ' controls close_Log bug Microsoft.net 2.0
    ''' <summary>
    ''' The one connection object for the process, set in Manager_Main_Form_Shown to a
    ''' Manager_as_Server or a Manager_as_Client; every send, print and close in this class goes
    ''' through it.
    ''' </summary>
    Shared server As FB_Socket.Socket_Connection_Interface
    ''' <summary>
    ''' Created on first use by MsgListSelectButton_Click and set back to Nothing when that form is
    ''' disposed, so the next click builds a fresh one.
    ''' </summary>
    Public WithEvents cmsf As CustomMsgSelectForm = Nothing ' select msg to send from livet
    ''' <summary>
    ''' Read only by MainTabControl_DrawItem: a blinking tab shows its blink color while this is
    ''' True and its normal color while it is False.
    ''' </summary>
    Public blink_state As Boolean
    ''' <summary>
    ''' Built in the constructor with this form and closed first in FormClosed.
    ''' </summary>
    Private t As My_Timer


    ''' <summary>
    ''' Runs once per process: the flag is set before the modal message box, so a second
    ''' notification during the box returns early, and FormClosed sets it too, so closing the router
    ''' link on exit shows no message.
    ''' </summary>
    Public Sub Connection_Terminated() Implements FB_Socket.Client_Interface.Connection_Terminated
        If Shutting_Down Then
            Return ' quit is already handled from the bug of .net2
        End If
        Shutting_Down = True
        Utils.ShowMessageBoxAtPointer("התקשורת עם הנתב נותקה" & vbNewLine & _
        "נא לברר ולהריץ שוב")
        ' On a socket or web thread: closing the main window on its UI thread ends the program
        Me.Invoke(New MethodInvoker(AddressOf Me.Close))
        Shutting_Down = True
    End Sub

    ''''''''''''' configs read from ini file '''''''''''''''''
    Dim WEB_ADDR, SERVER_TYPE As String
    ''' <summary>
    ''' Shared; read from the ini file and sent with every web service report as the site
    ''' identifier.
    ''' </summary>
    Public Shared SUB_SITE As String
    ''' <summary>
    ''' Untyped; set in Shown to WEB_ADDR &amp; "/" &amp; SUB_SITE and passed as the first argument
    ''' of every send to a flash client.
    ''' </summary>
    Public Shared FULL_SITE_PATH
    Dim SERVER_ADDR As String
    Dim CONNECTION_MODE As String
    ''' <summary>
    ''' Filled by implicit conversion of the seventh ini value, so non-numeric text there throws in
    ''' Shown.
    ''' </summary>
    Dim TCP_TIMEOUT As Integer
    ''' <summary>
    ''' Compared with "On" for the main log and with "Off" for tab logs in PrintOut.
    ''' </summary>
    Dim DEBUG_MODE As String
    Public FLASH_PARAMS As String
    ''' <summary>
    ''' Untyped; kept as the text read from the ini file and passed on unchanged.
    ''' </summary>
    Dim FLASH_SERVER_PORT, ASP_SERVER_PORT
    ''''''''''' end of configs read from ini file '''''''''''
    Dim ini_f_name As String

    ''' <summary>
    ''' Created in Shown only after the connection has started.
    ''' </summary>
    Private sound_notifier As Sound_Notifier
    ''' <summary>
    ''' Holds each one-shot timer made by send_delayed_Message_to_Flash so it stays referenced until
    ''' it fires; nothing in this class removes entries.
    ''' </summary>
    Private t2 As New List(Of Threading.Timer)
    ''' <summary>
    ''' Flashes the window while it is minimized (PrintOut) and stops flashing when it is restored
    ''' (OnResize).
    ''' </summary>
    Private fwFlash As New Flash_Window

    ' private stuff
    Const log_name As String = "data\MineVia_log.txt"
    ''' <summary>
    ''' Limit for the red blink: once a tab has been painted in its red state more than 10 times,
    ''' very_long_blick keeps it steadily red and RefreshTabs stops invalidating it.
    ''' </summary>
    Private Const N_BLINKS As Integer = 10
    ''' <summary>
    ''' Maps every TabPage to its Tab_Info, closed tabs included; close_Tab removes a tab only from
    ''' ht_by_ip_port, so closed tabs stay here until CloseTab disposes them.
    ''' </summary>
    Private ht_by_tab As New Hashtable

    ''' <summary>
    ''' A tab is active until close_Tab sets its closed flag.
    ''' </summary>
    Public Function Is_Tab_Connection_Active(ByVal ti As Tab_Info)
        Return Not ti.closed
    End Function

    ''' <summary>
    ''' For each tab, invalidates the header of blinking tabs so DrawItem repaints them. It sends
    ''' one Is_Alive probe to a live connection that has been silent for over 30 seconds. It closes
    ''' an ended tab that holds no critical data when a live tab has the same title. Tabs to close
    ''' are gathered first and closed after the loop, because CloseTab disposes pages and would
    ''' shift the indexes used in the loop.
    ''' </summary>
    Public Sub RefreshTabs()
        Dim any_changed As Boolean = False
        Dim htToClose As New Hashtable()
        ' Runs i from 1 to TabCount and reads page i - 1, so it covers indexes 0 to TabCount - 1.
        For i As Integer = 1 To MainTabControl.TabCount
            Dim tp As TabPage = MainTabControl.GetControl(i - 1)
            Dim ti As Tab_Info = ht_by_tab(tp)
            ' A red tab is repainted only while red_blick_count <= N_BLINKS; with a count of 11 it
            ' is left as last drawn.
            If ti.green_blick Or (ti.red_blick And ti.red_blick_count <= N_BLINKS) Then
                Dim tab_rect As Rectangle = MainTabControl.GetTabRect(i - 1)
                ' Shrinks the rectangle by 2 pixels at each side horizontally, so only the inside
                ' of the header is repainted.
                tab_rect.Inflate(-2, 0)
                MainTabControl.Invalidate(tab_rect)
                any_changed = True
            End If
            If Is_Tab_Connection_Active(ti) Then
                ' Example: with the last ping at 12:00:00, the check first passes after 12:00:30.
                ' force_sent keeps the probe to one per silence, because nothing here clears it.
                If ti.last_ping < Now.AddSeconds(-30) Then
                    If Not ti.force_sent Then
                        ti.force_sent = True
                        server.send_a_Message_to_Flash(FULL_SITE_PATH, ti.ip_port, "<Server_Message Type=""2"" Op=""Is_Alive"" />")
                    End If
                End If
            Else
                ' Tabs that received critical data are kept, so the operator can still read them
                ' after the client is gone.
                If Not ti.has_critic_data Then
                    Dim has_active_twin As Boolean = False
                    ' Only tabs still in ht_by_ip_port are searched, and close_Tab removes ended
                    ' tabs from it, so a twin here is normally a live reconnection under the same
                    ' nickname.
                    For Each other As Tab_Info In ht_by_ip_port.Values
                        If other Is ti Then Continue For
                        If Is_Tab_Connection_Active(other) And ti.tab.Text = other.tab.Text Then has_active_twin = True
                    Next
                    ' Keyed by the Tab_Info itself, so one tab is collected only once.
                    If has_active_twin Then htToClose.Add(ti, Nothing)
                End If
            End If
        Next
        For Each closing_ti As Tab_Info In htToClose.Keys
            ' Forced, so CloseTab never shows its confirmation dialog for these ended tabs.
            CloseTab(closing_ti.tab, True)
            PrintOut(Nothing, "Client Disconnected from " & closing_ti.ip_port & " Tab was closed.", False, False, False)
        Next
        ' Paints the invalidated header regions now instead of waiting for the next paint message.
        If any_changed Then MainTabControl.Update()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SetStyle(ControlStyles.UserPaint, True)
        ' Double buffering with all painting in WM_PAINT avoids flicker while the owner-drawn tab
        ' headers blink.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, False)
        ' get command line parameter - account name
        Dim account As String = Nothing
        ' The first command-line argument, if any, is the account name that picks the ini and icon
        ' files.
        If My.Application.CommandLineArgs.Count <> 0 Then
            account = My.Application.CommandLineArgs.Item(0)
        End If
        ' For example, the argument "shop" gives "shop_MineVia.ini" and "icons\shop_MineVia.ico".
        ' With no argument the names are "MineVia.ini" and "icons\MineVia.ico".
        Dim prefix As String = IIf(account Is Nothing, "", account & "_")
        ini_f_name = prefix & "MineVia.ini"
        ' The icon file must exist relative to the current directory, or the Icon constructor
        ' throws and the form is not created.
        Me.Icon = New Icon("icons\" & prefix & "MineVia.ico")
        ' Created last, after the icon and styles are set.
        t = New My_Timer(Me)

    End Sub

    Public Sub MyPrint(ByVal ip_port As String, ByVal txt As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean) _
                            Implements FB_Socket.GUI_Interface.MyPrint

        ' The connection object decides how the text reaches the form, so GUI prints from socket
        ' code all pass through it.
        server.sci_MyPrint(ip_port, txt, do_play, is_first_line, has_critic_data)

    End Sub

    ''' <summary>
    ''' Parses one router message, checks that the root is ROUTER_Message and dispatches on its Type
    ''' attribute. Unknown types and unknown FLASH_DATA payload names throw. For FLASH_DATA that the
    ''' connection object did not write to the database, it asks the connection to keep reading from
    ''' that client.
    ''' </summary>
    Public Sub New_Message_Received(ByVal unused_con_ip_port As String, ByVal xml_str As String) _
        Implements FB_Socket.Client_Interface.New_Message_Received

        Dim xml_document As New Xml.XmlDocument ' parse xml
        ' Malformed XML throws here, before any dispatch.
        xml_document.LoadXml(xml_str)
        ' The first node is taken as the ROUTER_Message element, and its first child as the
        ' payload, which only FLASH_DATA reads.
        Dim rm As Xml.XmlElement = xml_document.FirstChild        ' select the first (only) node 
        Dim msg_data As Xml.XmlElement = rm.FirstChild           ' select the first (only) node data
        With rm
            If .Name <> "ROUTER_Message" Then
                Throw New Exception("in handle_Message_Received_at_the_Router. " & rm.Name & " not handled.")
            End If

            Dim ip_port As String = rm.GetAttribute("IP_PORT")
            Dim msg_Type As String = rm.GetAttribute("Type")
            ' The root's InnerXml is the payload element as text, and that text, not msg_data, is
            ' what the handlers receive.
            Dim msg_data_Content As String = rm.InnerXml

            Select Case msg_Type
                Case "NEW_FLASH_CONNECTION"
                    server.handle_Flash_New_Connect(ip_port)
                Case "ASP_DATA"
                    server.handle_Asp_Data_Received(msg_data_Content)
                Case "FLASH_DATA"
                    Select Case msg_data.Name
                        ' These names only pass the check; every accepted payload goes on to
                        ' handle_Flash_Data_Received unchanged.
                        Case "Ping_and_Info", "Text_Message", "Flash_Cookie", _
                        "This_Is_Client_Connection", "policy-file-request"
                        Case Else
                            Throw New Exception("Unhandled " & msg_data.Name)
                    End Select
                    Dim was_written_to_db As Boolean
                    ' was_written_to_db is filled by the callee through a ByRef parameter.
                    server.handle_Flash_Data_Received(ip_port, msg_data_Content, was_written_to_db)
                    If Not was_written_to_db Then
                        ' the data is designated to be received by the flash socket (because it was not inserted to the DB)
                        server.wait_for_next_Flash_data(ip_port)
                    End If

                Case "FLASH_CONNECTION_TERMINATED"
                    ' The reason attribute chooses between a forced tab close and a marked
                    ' disconnect in handle_Flash_Connection_Terminated.
                    handle_Flash_Connection_Terminated(ip_port, rm.GetAttribute("reason"))
                Case Else
                    Throw New Exception("Unhandled " & msg_Type)

            End Select
        End With
    End Sub ' handle_Message_Received_at_the_Router


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
    Public Shared ht_by_ip_port As New Hashtable
    Public Sub PreAuthenticate(ByVal service As FB_WS.ObreZoWS, Optional ByVal is_unix As Boolean = True)
        service.PreAuthenticate = True
        service.Credentials = System.Net.CredentialCache.DefaultCredentials
        service.Url = WEB_ADDR + "/ws/" + IIf(SERVER_TYPE = "PHP", "ws.php?wsdl", "FB_WS.asmx")
    End Sub

    ''' <summary>
    ''' Runs on the thread started at the end of Shown, so a slow web call does not block the
    ''' window.
    ''' </summary>
    Public Sub Call_WS_Report_on_Server_Start() ' this is a purely remote sub
        Try
            Dim service As New FB_WS.ObreZoWS
            PreAuthenticate(service)
            Dim args As String = _
            "," & CONNECTION_MODE & "," & _
            WEB_ADDR & "," & _
            SERVER_ADDR & "," & _
            FLASH_SERVER_PORT & "," & _
            ASP_SERVER_PORT & ",TCP," & _
            TCP_TIMEOUT & "," & _
            DEBUG_MODE & vbNewLine & _
            FLASH_PARAMS

            service.Report_on_Manager_Start(SUB_SITE, args)
        Catch ex As Exception
            ' A failed start report ends the program; Invoke runs Close on the UI thread because
            ' this code runs on a worker thread.
            Utils.ShowMessageBoxAtPointer("איתחול מול שרת ה-Web נכשל" & vbNewLine & _
            "נא לבדוק תקינות קובץ ini" & vbNewLine & _
            "ולהפעיל שוב")
            ' On a socket or web thread: closing the main window on its UI thread ends the program
            Me.Invoke(New MethodInvoker(AddressOf Me.Close))
            Return
        End Try
        MyPrint(Nothing, "Success call to WebService: Report_on_Manager_Start.", False, False, True)
    End Sub

    ''' <summary>
    ''' Called from FormClosed on the UI thread; errors are swallowed so closing goes on either way.
    ''' </summary>
    Public Sub Call_WS_Report_on_Server_Exit() ' this is a purely remote sub
        Try
            Dim service As New FB_WS.ObreZoWS
            PreAuthenticate(service)
            service.Report_on_Manager_Exit(SUB_SITE)
        Catch ex As Exception
        End Try
        MyPrint(Nothing, "Success call to WebService: Report_on_Manager_Exit.", False, False, True)

    End Sub ' Call_WS_Report_on_Server_Exit

    ''' <summary>
    ''' Both lines are passed as first lines and as critical data.
    ''' </summary>
    Private Sub Print_Title(ByVal mode As String)
        MyPrint(Nothing, "FB Manager for site " & WEB_ADDR & "/" & SUB_SITE & vbNewLine & _
                        "started on " & Utils.CurDateTimeString() & "", False, True, True)
        MyPrint(Nothing, "using " & mode & " mode.", False, True, True)
    End Sub

    ''' <summary>
    ''' The ini file is read from the current directory. Lines starting with "#" are skipped, and
    ''' the first ten remaining lines are positional: web address, server type, sub-site, connection
    ''' mode, flash port, ASP port, TCP timeout, debug mode, server address and flash parameters.
    ''' The array holds at most 26 lines.
    ''' </summary>
    Private Sub Manager_Main_Form_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim sr As New System.IO.StreamReader(IO.Directory.GetCurrentDirectory() + "\" + ini_f_name)
        Dim ini_params(25) As String
        Dim cnt As Integer = 0

        Do
            Dim line As String = sr.ReadLine()
            If (line Is Nothing) Then
                Exit Do
            End If
            If line.StartsWith("#") Then ' comment
                Continue Do
            End If
            ini_params(cnt) = line
            cnt += 1
        Loop

        ' The values are taken by position alone, so removing or reordering a non-comment line
        ' shifts every later setting.
        WEB_ADDR = ini_params(0)
        SERVER_TYPE = ini_params(1)
        SUB_SITE = ini_params(2)
        FULL_SITE_PATH = WEB_ADDR + "/" + SUB_SITE

        CONNECTION_MODE = ini_params(3)
        FLASH_SERVER_PORT = ini_params(4)
        ASP_SERVER_PORT = ini_params(5)

        TCP_TIMEOUT = ini_params(6)

        DEBUG_MODE = ini_params(7)
        SERVER_ADDR = ini_params(8)
        FLASH_PARAMS = ini_params(9)

        Dim err As String = Nothing

        ' The mode decides the type of the shared server object; in both modes err is Nothing on
        ' success or holds a message to show.
        Select Case Me.CONNECTION_MODE
            Case "Server_Mode"
                ' Server mode listens on the flash and ASP ports itself.
                server = New Manager_as_Server(Me, FLASH_SERVER_PORT, ASP_SERVER_PORT, DEBUG_MODE, Me.TCP_TIMEOUT)
                Print_Title("Server")
                err = server.start_IP_Servers()
            Case "Client_Mode"
                ' In client mode the form is passed twice, once as the GUI interface and once as
                ' the client interface that receives router messages and the termination notice.
                Dim c As New Manager_as_Client(FULL_SITE_PATH, Me.SERVER_ADDR, FLASH_SERVER_PORT, Me, Me)
                server = c
                Print_Title("Client")
                MyPrint(Nothing, "Connecting to FB Router at " & SERVER_ADDR & ":" & FLASH_SERVER_PORT, False, False, True)
                err = c.Connect_to_FB_Router()
            Case Else
                Throw New Exception("Unrecognized CONNECTION_MODE: " & Me.CONNECTION_MODE)

        End Select

        ' A start error shows a message and ends the program before the sound notifier or the web
        ' report are set up.
        If Not err Is Nothing Then
            Utils.ShowMessageBoxAtPointer(err & vbNewLine & _
                       "נא לבדוק את הסיבה ולהריץ שוב")
            Application.Exit()
            Return
        End If

        sr.Close()
        ' Index 1 sends to the selected tab; index 0 is the "Everyone" choice checked throughout
        ' this class.
        ToComboBox.SelectedIndex = 1

        Me.sound_notifier = New Sound_Notifier(Me)

        Dim browse_site As String = WEB_ADDR
        Dim pos As Integer = browse_site.IndexOf("//")
        If pos <> -1 Then
            ' remove Http:// or Https://
            browse_site = browse_site.Substring(pos + 2)
        End If
        ' remove WWW.
        If browse_site.StartsWith("wWw.", StringComparison.CurrentCultureIgnoreCase) Then browse_site = browse_site.Substring(4)

        Me.Text = "FB Manager - " & browse_site & " - " & SUB_SITE

        ' The start report runs on its own thread; on failure it closes the form through Invoke.
        Dim myThread As New Threading.Thread(AddressOf Call_WS_Report_on_Server_Start)
        myThread.Start()
    End Sub

    ''' <summary>
    ''' Shutting down stops the timer first, then closes all flash sockets, then reports the exit to
    ''' the web service.
    ''' </summary>
    Private Sub Manager_Main_Form_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Shutting_Down = True ' closing the router connection below is no lost connection
        t.Close()
        server.Close_All_Flash_Sockets(True)
        Call_WS_Report_on_Server_Exit()
    End Sub

    ''' <summary>
    ''' Callers decide whether a sound is wanted; a False play argument returns at once.
    ''' </summary>
    Public Sub PlaySound(ByVal type As Sound_Notifier.Type, ByVal play As Boolean)
        If Not play Then
            Return
        End If

        Me.sound_notifier.Play(type)

    End Sub

    ''' <summary>
    ''' Sends msg_xml to ip_port after milisec milliseconds, for example 7000 for the auto-reply in
    ''' PrintOut.
    ''' </summary>
    Private Sub send_delayed_Message_to_Flash(ByVal milisec As Integer, ByVal ip_port As String, ByVal msg_xml As String)
        ' A one-shot timer, because the period is Infinite. Tick runs on a thread-pool thread.
        ' Every timer stays referenced, so none is collected before it fires.
        Me.t2.Add(New Threading.Timer(AddressOf Tick, New Message_Params(ip_port, msg_xml), milisec, Threading.Timeout.Infinite))

    End Sub

    Private Class Message_Params
        Public ip_port As String
        Public msg_xml As String

        Sub New(ByVal ip_port As String, ByVal msg_xml As String)
            Me.ip_port = ip_port
            Me.msg_xml = msg_xml
        End Sub

    End Class

    ''' <summary>
    ''' Runs on a thread-pool thread and calls the connection object directly, not through the UI
    ''' thread.
    ''' </summary>
    Private Sub Tick(ByVal state As Object)
        Dim params As Message_Params = state
        server.send_a_Message_to_Flash(FULL_SITE_PATH, params.ip_port, params.msg_xml)
    End Sub

    ''' <summary>
    ''' Restoring the window to Normal stops the flashing that PrintOut starts while it is
    ''' minimized.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)


        MyBase.OnResize(e)  ' MyBase is inherited from the form

        Select Case Me.WindowState
            Case FormWindowState.Normal
                fwFlash.Flash(Me, Flash_Window.enuFlashOptions.FLASHW_STOP, 0)
            Case FormWindowState.Minimized
            Case FormWindowState.Maximized
        End Select

    End Sub

    ''' <summary>
    ''' Returns the Text of the first tblMessages row whose Type is "UnAvMsg", or a built-in text
    ''' when there is none; callers escape the result with FixFlashText.
    ''' </summary>
    Private Function ImNotAvailableStr()
        Dim asp_com As OleDb.OleDbCommand = Nickname_DB.get_new_command()
        asp_com.CommandText = "SELECT Text FROM tblMessages where [Type] = ""UnAvMsg"""
        Dim asp_dr As OleDb.OleDbDataReader = asp_com.ExecuteReader()
        If asp_dr.HasRows Then
            asp_dr.Read()
            Dim text As Object = asp_dr("Text")
            asp_dr.Close()
            Return text
        Else
            asp_dr.Close()
            Return "אני לא זמין כרגע. ניתן להשאיר לי הודעות בצ'אט. תודה, דני"
        End If
    End Function

    ''' <summary>
    ''' Every displayed line passes through here. Lines with no ip_port go to the main log box (only
    ''' in debug mode or when critical) and to the log file with a MAIN prefix. Tab lines go to the
    ''' log file with the ip_port and then to that tab's text box. The window flashes 9999 times
    ''' while minimized. "Tx" lines never play a sound.
    ''' </summary>
    Public Sub PrintOut(ByVal ip_port As String, ByVal str As String, ByVal do_play As Boolean, ByVal is_first_line As Boolean, ByVal has_critic_data As Boolean)
        ' print the message depending on the policy and the type

        If WindowState = FormWindowState.Minimized Then
            fwFlash.Flash(Me, Flash_Window.enuFlashOptions.FLASHW_ALL, 9999)
        End If

        If str.StartsWith("Tx") Then
            do_play = False
        End If
        ' After the click sound plays, do_play is cleared so the same line does not also play the
        ' message sound.
        If str.Contains("RxClick") Then
            PlaySound(Sound_Notifier.Type.RxClick, do_play And NotifyMsgCheckBox.Checked)
            do_play = False
        End If

        If (ip_port Is Nothing) Then
            ' With DEBUG_MODE other than "On", only critical lines reach the main log box, yet
            ' every line still goes to the file.
            If DEBUG_MODE = "On" OrElse has_critic_data Then
                LogTextBox.Text &= str & vbNewLine
                Utils.ScrollTextboxToBottom(LogTextBox)
            Else
                ' ignore debug data
            End If
            ' Appends to a path relative to the current directory; a first line is preceded by an
            ' empty line to separate runs in the file.
            My.Computer.FileSystem.WriteAllText(log_name, _
            IIf(is_first_line, vbNewLine, "") & "[MAIN " & Utils.CurDateTimeString() & "] " & str & vbNewLine, True)
            PlaySound(Sound_Notifier.Type.RxMessage, do_play)
            Return
        Else
            ' A new connection gets the not-available message while that box is checked: at once
            ' for an ip_port with no stored nickname, or after 7 seconds through a one-shot timer
            ' when a nickname is known.
            If (str.StartsWith("Connected from")) Then
                If UnavailableCheckBox.Checked Then
                    Dim msg_xml As String = "<Server_Message Type=""2"" Op=""Operation.Message"" " & _
                    "Text=""" & FixFlashText(ImNotAvailableStr()) & """/>"
                    Dim nickname As String = Nickname_DB.get_Nickname_by_ip_port(ip_port)

                    If nickname Is Nothing Then
                        server.send_a_Message_to_Flash(FULL_SITE_PATH, ip_port, msg_xml)
                    Else
                        send_delayed_Message_to_Flash(7000, ip_port, msg_xml)
                    End If


                End If
                ' The new-connection sound depends only on its own checkbox, not on do_play.
                PlaySound(Sound_Notifier.Type.NewConnection, NotifyConnectCheckBox.Checked)

            ElseIf NotifyMsgCheckBox.Checked And str.StartsWith("Rx") Then
                PlaySound(Sound_Notifier.Type.RxMessage, do_play)

            End If

            ' Written before the debug check below, so the file holds tab lines that the tab
            ' itself does not show.
            My.Computer.FileSystem.WriteAllText(log_name, _
            "[TAB- " & Utils.CurDateTimeString() & " " & ip_port & "] " & str & vbNewLine, True)

            Try
                ' A missing ip_port, as for a closed tab, gives Nothing from the Hashtable; the
                ' member access then throws and the Catch drops the line.
                Dim ti As Tab_Info = ht_by_ip_port(ip_port)
                If has_critic_data Then
                    ' Once set, the flag stays on, and RefreshTabs keeps the tab open after its
                    ' client leaves.
                    ti.has_critic_data = True
                Else
                    If DEBUG_MODE = "Off" Then
                        Return ' dont print this
                    End If

                End If
                With ti.text_box
                    ' A new line is put only between entries, so the box never starts with an
                    ' empty line.
                    .Text &= IIf(ti.text_box.Text = "", "", vbNewLine) & str
                    Utils.ScrollTextboxToBottom(ti.text_box)
                End With
            Catch ex As Exception
                Return ' message to no longer existing Tab (try again later)
            End Try

        End If


    End Sub


    ''' <summary>
    ''' Unchecking stops any sound the media player is playing.
    ''' </summary>
    Private Sub NotifyCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyConnectCheckBox.CheckedChanged
        If NotifyConnectCheckBox.Checked = False Then
            AxWindowsMediaPlayer1.Ctlcontrols.stop()
        End If
    End Sub

    ''' <summary>
    ''' Returns "Everyone" for broadcast, "no one" when the selected tab's connection has ended, or
    ''' else the selected tab's title.
    ''' </summary>
    Private Function WhoIsSelected() As String
        If ToComboBox.SelectedIndex = 0 Then
            Return "Everyone"
        Else

            Dim ti As Tab_Info = ht_by_tab(MainTabControl.SelectedTab)
            If ti.red_blick Then
                Return "no one"
            Else
                Return ti.tab.Text
            End If
        End If
    End Function

    ' returns true or false depending if the message was sent or not
    Public Function Send_String(ByVal str As String, Optional ByVal warn As Boolean = True) As Boolean
        ' ht_by_ip_port holds only live tabs, so a count of 0 means there is no connected client.
        If ht_by_ip_port.Count = 0 Then

            If warn Then
                MsgBox("אין למי לשלוח")
            End If
            Return False
        End If

        ' Index 0 broadcasts; otherwise the message goes to the selected tab's ip_port.
        If ToComboBox.SelectedIndex = 0 Then
            server.broadcast_Flash_Message(FULL_SITE_PATH, str)
        Else
            Dim ti As TabPage = MainTabControl.SelectedTab
            If ti Is Nothing Then
                Throw New Exception("Can it be?")
            End If

            Dim ip_port As String = ht_by_tab(ti).ip_port

            server.send_a_Message_to_Flash(FULL_SITE_PATH, ip_port, str)
        End If

        ' The input box is cleared only when the message was handed to the connection object.
        InputTextBox.Text = ""
        Return True
    End Function

    ''' <summary>
    ''' Sends the input box text as a Type 1 message with the escaped text in Op, then echoes it to
    ''' the main log when it was broadcast, and to the tabs.
    ''' </summary>
    Private Sub Send_Txt_Message()
        Dim q_txt As String = InputTextBox.Text
        If q_txt = "" Then
            ' nothing was written here
            Utils.ShowMessageBoxAtPointer("אין מה לשלוח")
        Else

            If Not Send_String("<Server_Message Type=""1"" Op=""" & FixFlashText(q_txt) & """ />") Then
                Return
            End If
            Dim str As String = WhoIsSelected()

            If str Is "Everyone" Then
                PrintOut(Nothing, "Sent Msg to Everyone: " & q_txt, False, False, True)
            End If
            PrintToTabs("Sent Msg: " & q_txt, False, True) ' print this message selectivly only to the open tab
        End If

    End Sub
    ' send text message on enter
    Private Sub InputTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles InputTextBox.KeyPress
        ' Character 13 is Enter; Handled stops the text box from also processing the key.
        If Asc(e.KeyChar) = 13 Then
            e.Handled = True
            Send_Txt_Message()
        End If
    End Sub

    ' send text message on click
    Private Sub SendButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendButton.Click
        Send_Txt_Message()
    End Sub

    ''' <summary>
    ''' In broadcast mode it prints to every live tab; otherwise only to the selected tab.
    ''' </summary>
    Private Sub PrintToTabs(ByVal str As String, ByVal do_play As Boolean, ByVal has_critic_data As Boolean)
        ' print to the selected tab
        If ToComboBox.SelectedIndex = 0 Then
            For Each ip_port As String In ht_by_ip_port.Keys

                PrintOut(ip_port, str, do_play, False, has_critic_data)
            Next
        Else
            PrintOut(ht_by_tab(MainTabControl.SelectedTab).ip_port, str, do_play, False, has_critic_data)
        End If
    End Sub


    ''' <summary>
    ''' Echoes an operator action: a closed selected tab shows a warning instead; a broadcast also
    ''' goes to the main log. Example: action "Ask.YN" with str "Q" prints "Tx:Ask.YN: Q" to the
    ''' tabs, and the "Tx" prefix keeps it silent.
    ''' </summary>
    Public Sub ButtonActionPrintOut(ByVal action As String, Optional ByVal str As String = Nothing)
        Dim q_text As String = IIf(str Is Nothing, "", ": " & str)

        Dim str2 As String = WhoIsSelected()

        If str2 Is "no one" Then
            Utils.ShowMessageBoxAtPointer("Tab is not operational anymore.")
        Else
            If str2 Is "Everyone" Then
                PrintOut(Nothing, action & " sent to Everyone" & q_text, False, False, True)
            End If

            PrintToTabs("Tx:" & action & q_text, False, True) ' print this message selectivly only to the open tab
        End If

    End Sub

    ''' <summary>
    ''' The extension is the text after the last dot, in lower case; with no dot it is the whole
    ''' link. Example: "a/b.ZIP" gives "zip" and a File link; "a/b.html" gives a Page link.
    ''' </summary>
    Private Function SendLink(ByVal link As String, ByVal target As String) As Boolean
        ' check if link is of either link or file type
        Dim ext As String = link.Substring(link.LastIndexOf(".") + 1).ToLower
        ' look for important file extensions
        Select Case ext
            Case "exe", "doc", "zip"
                Dim file_msg As String = "<Server_Message Type=""3"" linkType = ""File"" " & _
                 "Link=""" & link & """ Target=""" & target & _
                """ />"
                Return Send_String(file_msg)
            Case Else
                Dim page_msg As String = "<Server_Message Type=""3"" linkType = ""Page"" " & _
                "Link=""" & link & """ Target=""" & target & _
                """ />"
                Return Send_String(page_msg)
        End Select
    End Function

    ''' <summary>
    ''' Builds a Type 5 message that names "parent." plus cmd as a javascript function and passes
    ''' cmd_args as its argument text.
    ''' </summary>
    Private Function SendCmd(ByVal cmd As String, ByVal cmd_args As String) As Boolean

        ' Ampersands become the token "my_amp;" so no raw "&" lands inside the XML attribute.
        cmd_args = cmd_args.Replace("&", "my_amp;")

        ' send to the client a call to the javascript function cmd (on parent document).
        Return Send_String("<Server_Message Type=""5"" cmdType = ""javascript"" cmd = ""parent." & _
            cmd & """ cmdArgs = """ & cmd_args & _
        """  />")

    End Function


    ''' <summary>
    ''' Text typed in the input box overrides the given link and is then cleared. The echo joins
    ''' target and "Link: " directly: a target "t" with link "x" prints "tLink: x".
    ''' </summary>
    Public Sub HandleUpDownButton(ByVal link As String, ByVal target As String)
        Dim curr_link As String
        If InputTextBox.Text = "" Then
            curr_link = link
        Else
            curr_link = InputTextBox.Text
            InputTextBox.Text = ""
        End If
        If Not SendLink(curr_link, target) Then
            Return
        End If
        ButtonActionPrintOut(target + "Link: " & curr_link)
    End Sub

    ''' <summary>
    ''' The command is echoed only when it was sent.
    ''' </summary>
    Public Sub HandleCmdButton(ByVal cmd As String, ByVal cmd_args As String)
        If Not SendCmd(cmd, cmd_args) Then Return
        ButtonActionPrintOut("Cmd: " & cmd & " (" & cmd_args & ")")
    End Sub

    ''' <summary>
    ''' Prints the action only when the message was sent.
    ''' </summary>
    Private Sub WelcomeIntroButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WelcomeIntroButton.Click
        If Not Send_String("<Server_Message Type=""2"" Op=""Operation.WelcomeIntro"" />") Then Return
        Me.ButtonActionPrintOut("Welcome")
    End Sub

    Private Sub SeeYouByeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SeeYouByeButton.Click
        If Not Send_String("<Server_Message Type=""2"" Op=""Operation.SeeYouBye"" />") Then Return
        Me.ButtonActionPrintOut("SeeYouBye")
    End Sub

    ''' <summary>
    ''' A double quote becomes two single quotes, and "&" and "<" their entities, so the text can
    ''' sit inside a double-quoted XML attribute.
    ''' </summary>
    Private Function FixFlashText(ByVal str As String) As String ' fix the incompatability of the quotation marks
        ' Besides escaping, a text whose last character is "?", "." or "!" preceded by a Hebrew
        ' letter in the range from א to ת gets that mark moved to the front: "אב!" becomes "!אב".
        Dim len As Integer = str.Length
        ' Empty text is returned at once, because the last-character check below needs at least
        ' one character.
        If (len = 0) Then
            Return str
        End If
        str = str.Replace("""", "''").Replace("&", "&amp;").Replace("<", "&lt;")
        ' The length is read again because the replacements above make the text longer.
        len = str.Length
        Dim lastChar As String = str(len - 1)
        If len > 1 AndAlso (lastChar = "?" Or lastChar = "." Or lastChar = "!" Or lastChar = "?") _
                        AndAlso str(len - 2) >= "א" AndAlso str(len - 2) <= "ת" Then
            Return lastChar & str.Substring(0, len - 1)
        Else
            Return str
        End If
    End Function


    ''' <summary>
    ''' Example: val "Operation.Ask.YN" and q_txt "Q" give &lt;Server_Message Type="2"
    ''' Op="Operation.Ask.YN" Text="Q"  /&gt;. A q_txt of Nothing joins as empty text, which gives
    ''' Text="".
    ''' </summary>
    Public Shared Function create_Server_Message(ByVal val As String, ByVal PrintOutDescription As String, Optional ByVal q_txt As String = Nothing, Optional ByVal more_attributes As String = "") As String
        Return "<Server_Message Type=""2"" Op=""" & val & _
        """ Text=""" & q_txt & """ " & more_attributes & " />"
    End Function

    ' sends a bluescreen message to current client. return true if the message was sent.
    Private Function SendBlueScreenMsg(ByVal str As String, ByVal handleInputBox As Boolean, ByVal warn As Boolean) As Boolean
        ' When the text comes from the input box, an empty box shows a prompt and nothing is sent.
        If handleInputBox And InputTextBox.Text = "" Then
            Utils.ShowMessageBoxAtPointer("הדפס את השאלה קודם")
            Return False
        End If

        If Not Send_String(str, warn) Then
            Return False
        End If
        If handleInputBox Then
            InputTextBox.Text = ""
        End If
        Return True
    End Function


    ''' <summary>
    ''' A q_txt of Nothing means the input box text is used; only then is an empty box refused and
    ''' the box cleared after sending. Passing "" sends empty text without these checks.
    ''' </summary>
    Public Sub TxBlueScreenMsg(ByVal str As String, ByVal PrintOutDescription As String, Optional ByVal q_txt As String = Nothing, Optional ByVal more_attributes As String = "", Optional ByVal warn As Boolean = True)
        ' send blue screen message
        Dim handleInputBox As Boolean = False
        If q_txt Is Nothing Then
            handleInputBox = True
            q_txt = InputTextBox.Text
        End If
        ' The escaped text is both sent and echoed.
        q_txt = FixFlashText(q_txt)
        If Not SendBlueScreenMsg(create_Server_Message(str, PrintOutDescription, q_txt, more_attributes), handleInputBox, warn) Then
            Return 'the message was not sent
        End If

        ButtonActionPrintOut(PrintOutDescription, q_txt)
    End Sub

    Private Sub Ask1Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ask1Button.Click
        TxBlueScreenMsg("Operation.Ask.YN", "Ask.YN")
    End Sub

    Private Sub Ask2Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ask2Button.Click
        ' The three options are passed as extra attributes on the Server_Message.
        TxBlueScreenMsg("Operation.Ask.Combo", "Ask.Combo", , "Op1=""קצת"" Op2=""בינוני"" Op3=""הרבה""")
    End Sub

    Private Sub Ask3Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ask3Button.Click
        TxBlueScreenMsg("Operation.Ask.Text", "Ask.Text")
    End Sub

    Private Sub BlueMsgButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BlueMsgButton.Click
        TxBlueScreenMsg("Operation.Message", "BlueMsg")
    End Sub

    Public Sub ConfirmMsgButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfirmMsgButton.Click
        ' send a confirmation msg
        TxBlueScreenMsg("Operation.ConfirmMessage", "ConfirmMessage")
    End Sub
    Private Sub ClearBlueButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearBlueButton.Click
        ' "" rather than Nothing, so the clear message is sent without needing text in the input
        ' box.
        TxBlueScreenMsg("Operation.ClearMessage", "ClearMessage", "")
    End Sub
    Private Sub RestartFlashButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DebugButton.Click
        ' Forces broadcast before sending, so the restart goes to every live client.
        ToComboBox.SelectedIndex = 0
        Dim asFuncName As String = "Operation.RestartFlash"
        Send_String("<Server_Message Type=""2"" Op=""" & asFuncName & """ />")
        ButtonActionPrintOut(asFuncName)
    End Sub
    Private Sub UnavailableCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UnavailableCheckBox.CheckedChanged
        ' The change is broadcast, and warn is False so no message box appears when no client is
        ' connected; while the box is checked, PrintOut also auto-replies to new connections.
        ToComboBox.SelectedIndex = 0
        If UnavailableCheckBox.Checked Then
            TxBlueScreenMsg("Operation.Message", "Operation.Message", ImNotAvailableStr(), , False)
        Else
            TxBlueScreenMsg("Operation.Message", "Operation.Message", "חזרתי. אני כאן", , False)
        End If
    End Sub


    ''' <summary>
    ''' Paints each tab header. A selected tab clears its green blink and unread flag and gets a
    ''' bold font, pink if its connection ended (and its red blink is stopped) or blue if live. An
    ''' unselected tab has red text and a background that alternates with blink_state: green shades
    ''' for new activity, pink shades for an ended connection until N_BLINKS is passed, after which
    ''' pink stays steady; otherwise it uses the tab's own color.
    ''' </summary>
    Private Sub MainTabControl_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MainTabControl.DrawItem

        'sender - The TabControl which raised this event
        'e - Information about the tab page and the control which must be drawn

        'First, get the RectangleF in which we're going to draw the Tab Page Header
        Dim tp As TabPage = Me.MainTabControl.TabPages(e.Index)

        Dim tabRect As Rectangle = Me.MainTabControl.GetTabRect(e.Index)
        Dim backColor As New SolidBrush(Color.Gray)
        Dim foreColor As New SolidBrush(Color.Black)
        Dim lf_size As Integer = 8
        Dim font_style As New Font(e.Font.Style, lf_size, FontStyle.Regular, GraphicsUnit.Point)
        Dim ti As Tab_Info = ht_by_tab(tp)
        ' Read before the counter changes below, so the paint that passes the limit still draws
        ' red.
        Dim very_long_blick As Boolean = ti.red_blick_count > N_BLINKS

        If (e.State And DrawItemState.Selected) <> 0 Then
            ti.green_blick = False
            ti.has_unread_message = False
            If ti.red_blick Then
                ' Setting the count past N_BLINKS stops the red blink for good once the operator
                ' has seen the tab.
                ti.red_blick_count = N_BLINKS + 1
                backColor.Color = Color.Pink
            Else
                backColor.Color = Color.DeepSkyBlue
            End If

            Dim regular_font As Font = font_style
            font_style = New Font(font_style.Style, lf_size, FontStyle.Bold, GraphicsUnit.Point)
            ' The regular font is replaced by a bold one, so the old one is disposed here.
            regular_font.Dispose()

        Else
            foreColor.Color = Color.Red
            If (blink_state And ti.green_blick) Then
                If ti.has_unread_message Then
                    backColor.Color = Color.LimeGreen
                Else
                    backColor.Color = Color.SpringGreen
                End If
            ElseIf (ti.red_blick And (very_long_blick Or blink_state)) Then
                If ti.has_unread_message Then
                    backColor.Color = Color.SandyBrown
                Else
                    backColor.Color = Color.Pink
                End If
                ' Each paint in the red state counts, including paints where blink_state is False
                ' and the normal color is shown.
                ti.red_blick_count += 1
            Else
                backColor.Color = ti.bg_col
            End If
        End If

        Dim sf As New StringFormat()


        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        'Draw the background
        e.Graphics.FillRectangle(backColor, tabRect)
        'Now draw the text.
        e.Graphics.DrawString(tp.Text, font_style, foreColor, tabRect, sf)
        ' Graphics objects for drawing are created on each paint, so all of them are disposed at
        ' the end.
        e.Graphics.ResetTransform()

        backColor.Dispose()
        foreColor.Dispose()
        font_style.Dispose()
        sf.Dispose()


    End Sub

    ''' <summary>
    ''' A live connection is closed on the server side only when forced or when the user answers
    ''' Yes; No keeps the tab. A tab whose connection has already ended is removed from both tables
    ''' and disposed. Any other tab is only marked closed through close_Tab and stays visible, so a
    ''' second close removes it.
    ''' </summary>
    Private Sub CloseTab(ByVal tp As TabPage, Optional ByVal force_Closing_socket As Boolean = False)
        ' close a tab when the user decides, and asks the server to close the socket too
        If tp Is Nothing Then
            ' there is no active tab or no active socket assigned to this tab
            Return
        End If
        Dim ti As Tab_Info = ht_by_tab(tp)

        If Not ti.closed Then ' connection on this socket is not alreay closed - server failed to notify this for some reason.


            If force_Closing_socket OrElse MsgBox("קשר עדיין פעיל" & vbNewLine & _
                            "האם ברצונך לאתחל?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Try
                    ' Errors while closing the socket are ignored so the tab state is still
                    ' updated.
                    server.Close_Flash_Connection(FULL_SITE_PATH, ti.ip_port)
                Catch ex As Exception
                End Try
            Else
                Return
            End If


        End If

        If ti.red_blick Then
            ht_by_tab.Remove(ti.tab)
            ' A new tab may hold this ip_port by now.
            If ht_by_ip_port(ti.ip_port) Is ti Then ht_by_ip_port.Remove(ti.ip_port)
            ' Disposing the page also removes it from the tab control.
            ti.tab.Dispose()
        Else
            Me.PrintOut(ti.ip_port, "Channel was closed.", False, False, False)
            close_Tab(ti)
        End If
    End Sub


    ''' <summary>
    ''' A right click closes the tab whose header rectangle contains the mouse point, after the same
    ''' confirmation as CloseTab.
    ''' </summary>
    Private Sub MainTabControl_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MainTabControl.MouseClick
        ' close a tab when the user right clicks it
        Dim TC As TabControl = CType(sender, TabControl)

        If e.Button = Windows.Forms.MouseButtons.Right Then
            For i As Integer = 0 To TC.TabCount - 1
                If TC.GetTabRect(i).Contains(e.Location) Then
                    CloseTab(TC.GetControl(i))
                    Exit Sub
                End If
            Next

        End If

    End Sub

    Public Function CreateTab(ByVal txt As String) As TabPage

        ' dynamically create the tab page
        Dim tab_page As New TabPage()
        tab_page.Text = txt
        tab_page.BackColor = Color.Chartreuse
        Return tab_page
    End Function


    ''' <summary>
    ''' The cookies are updated only when a flash cookie is given; the ASP cookie is looked up from
    ''' it in Nickname_DB.
    ''' </summary>
    Public Sub change_Tab_Title(ByVal ti As Tab_Info, ByVal nickname As String, ByVal flash_cookie As String)
        ti.tab.Text = nickname
        If Not flash_cookie Is Nothing Then
            ti.flash_cookie = flash_cookie
            ti.asp_cookie = Nickname_DB.get_asp_cookie_by_flash_cookie(flash_cookie)
        End If

    End Sub


    ''' <summary>
    ''' The title is the nickname, or the part of ip_port before the colon, so "host:1234" shows
    ''' "host". Both tables get the entry before the page is shown; Hashtable.Add throws on an
    ''' ip_port that is already live.
    ''' </summary>
    Public Sub add_Tab(ByVal ip_port As String, ByVal Nickname As String)

        Dim ip As String = ip_port.Split(":"c)(0)
        Dim tp As TabPage = CreateTab(IIf(Nickname Is Nothing, ip, Nickname))
        tp.UseVisualStyleBackColor = True

        Dim txt_bx As New TextBox
        txt_bx.Dock = System.Windows.Forms.DockStyle.Fill
        txt_bx.Multiline = True
        txt_bx.ReadOnly = True
        txt_bx.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        tp.Controls.Add(txt_bx)
        Dim ti As New Tab_Info(ip_port, tp, Color.Aqua, txt_bx, Nickname)

        ht_by_ip_port.Add(ip_port, ti)

        ht_by_tab.Add(tp, ti)
        MainTabControl.TabPages.Add(tp)
    End Sub

    ' Delegate Declaration
    Public Delegate Sub InvokeDelegateChangeCloseTab(ByVal ti As Tab_Info)
    Public Delegate Sub InvokeDelegateRefresh()

    ''' <summary>
    ''' BeginInvoke posts the refresh to the UI thread without waiting, so socket threads can call
    ''' this.
    ''' </summary>
    Public Sub RefreshDelegate()
        MainTabControl.BeginInvoke(New InvokeDelegateRefresh(AddressOf MainTabControl.Refresh))

    End Sub

    ''' <summary>
    ''' Renames the selected tab from the trimmed input box text and stores the name in Nickname_DB
    ''' with the tab's ip_port and cookies.
    ''' </summary>
    Private Sub RelateNameButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RelateNameButton.Click

        Dim new_nickname As String = InputTextBox.Text.Trim
        If new_nickname = "" Then
            Utils.ShowMessageBoxAtPointer("נא לכתוב שם")
            Return
        End If
        InputTextBox.Text = ""

        Dim tp As TabPage = MainTabControl.SelectedTab
        If tp Is Nothing Then
            Utils.ShowMessageBoxAtPointer("אין למי לשלוח")
            Return

        End If

        Dim ti As Tab_Info = ht_by_tab(tp)
        ti.tab.Text = new_nickname

        Nickname_DB.assign_Nickname(new_nickname, ti.ip_port, ti.asp_cookie, ti.flash_cookie)

    End Sub

    ''' <summary>
    ''' Marks a tab as ended: it stays visible in ht_by_tab but leaves ht_by_ip_port, so sends,
    ''' prints and twin searches skip it, and the refresh request makes DrawItem show it in pink.
    ''' </summary>
    Public Sub close_Tab(ByVal ti As Tab_Info)
        ti.red_blick = True
        ti.green_blick = False

        ht_by_ip_port.Remove(ti.ip_port)
        ti.closed = True
        Dim bg_col As Color = System.Drawing.Color.FromArgb(&HA3, &H9A, &H89)
        ti.text_box.BackColor = bg_col

        RefreshDelegate()

    End Sub

    ''' <summary>
    ''' An ip_port with no live tab is ignored. "policy-file sent" closes the tab at once;
    ''' "client-disconnected" logs the disconnect and posts close_Tab to the UI thread, so the tab
    ''' stays for review. Any other reason throws.
    ''' </summary>
    Public Sub handle_Flash_Connection_Terminated(ByVal ip_port As String, ByVal reason As String)
        Dim ti As Tab_Info = ht_by_ip_port(ip_port)
        If ti Is Nothing Then
            Return
        End If

        If reason = "policy-file sent" Then
            CloseTab(ti.tab, True)
        ElseIf reason = "client-disconnected" Then
            ' the tab stays there for the manager to supervise the actions made for the client
            MyPrint(Nothing, "Client " & IIf(Utils.Is_IP(ti.tab.Text), "", ti.tab.Text & " ") & "Disconnected from " & ip_port, False, False, True)
            MyPrint(ti.ip_port, "Disconnected on " & Utils.CurDateTimeString(), False, False, True)
            Me.BeginInvoke(New InvokeDelegateChangeCloseTab(AddressOf close_Tab), ti)
        Else
            Throw New Exception("Terminate Reason not recognized: '" & reason & "'.")
        End If


    End Sub

    Private Sub MsgListSelectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MsgListSelectButton.Click
        If cmsf Is Nothing Then
            cmsf = New CustomMsgSelectForm(Me)
        End If

        ' Sending it to the back, setting Normal and then bringing it to the front raises a reused
        ' window, minimized or not.
        cmsf.Show()
        cmsf.SendToBack()
        cmsf.WindowState = FormWindowState.Normal
        cmsf.BringToFront()

    End Sub

    ''' <summary>
    ''' Clearing the reference makes the next button click build a new form instead of showing a
    ''' disposed one.
    ''' </summary>
    Private Sub CustomMsgSelectForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsf.Disposed
        cmsf = Nothing
    End Sub

    ''' <summary>
    ''' Ended tabs are collected first and closed after the loop, because CloseTab disposes pages
    ''' and would shift the indexes used in the loop.
    ''' </summary>
    Private Sub CloseInactiveTabsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseInactiveTabsButton.Click
        Dim htInactiveTabs As New Hashtable()
        For i As Integer = 1 To MainTabControl.TabCount
            Dim tp As TabPage = MainTabControl.GetControl(i - 1)
            Dim ti As Tab_Info = ht_by_tab(tp)
            If ti.red_blick Then
                htInactiveTabs.Add(ti, Nothing)
            End If
        Next
        For Each ti As Tab_Info In htInactiveTabs.Keys
            CloseTab(ti.tab, True)
            Me.PrintOut(Nothing, "Inactive Tab " & ti.ip_port & " was closed.", False, False, False)
        Next
    End Sub


    Private Sub LinkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkUpButton.Click
        ' The input is "link,target". Without a comma the target is empty.
        Dim link_target() As String = InputTextBox.Text.Split(","c)

        ' Only the first two comma parts are used. This button sends the link without echoing it
        ' to the tabs.
        SendLink(link_target(0), If(link_target.Length > 1, link_target(1), ""))
    End Sub

    Private Sub CmdButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LinkDownButton.Click
        Dim txt As String = InputTextBox.Text
        Dim cmd_args As String = ""
        Dim pos As Integer = txt.IndexOf(","c)
        Dim cmd As String = txt
        ' The text is split at the first comma: "show,1,2" gives cmd "show" with arguments "1,2".
        ' A comma at position 0 is not split, so the whole text becomes the command.
        If pos > 0 Then
            cmd = txt.Substring(0, pos)
            cmd_args = txt.Substring(pos + 1)
        End If
        SendCmd(cmd, cmd_args)
    End Sub


End Class
