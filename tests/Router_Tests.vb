Imports FB_Router

''' <summary>Runs the router's window as the program does, on the tests' UI thread, at free ports.</summary>
Public Class Router_Harness
    Inherits Run_Folder

    ''' <summary>
    ''' Created on the UI thread by Run_Window and closed by Dispose, so each test's window lasts
    ''' only as long as its harness.
    ''' </summary>
    Public form As FB_Router_Form
    ''' <summary>
    ''' Both ports are picked when the fields initialise, ahead of the constructor body, so they are
    ''' known before the settings are written.
    ''' </summary>
    Public flash_port As Integer = Free_Port(), asp_port As Integer = Free_Port()

    Sub New()
        ' The listen ports are put in the router's settings before the form is created below.
        Global.FB_Router.My.MySettings.Default("FLASH_TCP_LISTEN_PORT") = flash_port
        Global.FB_Router.My.MySettings.Default("ASP_TCP_LISTEN_PORT") = asp_port
        form = Run_Window(Function() New FB_Router_Form())
    End Sub

    Public Function Wait_Log(ByVal text As String) As Boolean
        ' Only the read of the log text goes through Invoke onto the form's thread; the Contains
        ' check runs on the calling thread and is handed to Wait_For.
        Return Wait_For(Function() form.Invoke(Function() form.LogTextBox.Text).Contains(text))
    End Function

    Public Function Counts_Are(ByVal managers As Integer, ByVal sessions As Integer) As Boolean
        ' Both labels are read in one Invoke and must match exactly, so Counts_Are(1, 0) needs the
        ' text "Managers: 1 Sessions: 0".
        Return Wait_For(Function() form.Invoke(Function() form.ManagersLabel.Text & " " & form.SessionsLabel.Text) = _
                                   "Managers: " & managers & " Sessions: " & sessions)
    End Function

    Public Overrides Sub Dispose()
        ' The window is closed before the base Dispose runs.
        Close_Window(form)
        MyBase.Dispose()
    End Sub
End Class

''' <summary>The router, with a Client_Mode manager behind it where a test needs one.</summary>
Public Class Router_Tests

    Private Shared Function Site(ByVal m As Manager_Harness) As String
        Return "http://localhost:" & m.ws_port & "/demo"
    End Function

    <Fact>
    Public Sub Manager_Registers_Once_Per_Site_And_Its_Close_Drops_The_Site()
        Using r As New Router_Harness(), m As New Manager_Harness("Client_Mode", r.flash_port)
            Assert.True(r.Wait_Log("Manager detected from"))
            Assert.True(r.Counts_Are(1, 0))
            Using second As TcpClient = Connect(r.flash_port)
                Send(second, "<This_Is_Manager_Connection Site=""" & Site(m) & """/>")
                ' A read of 0 bytes means the router closed this second connection without sending
                ' anything.
                Assert.Equal(0, second.GetStream().Read(New Byte(9) {}, 0, 10))
            End Using
            Assert.True(r.Wait_Log("Manager already connected on site " & Site(m) & ". New Connection rejected."))
            Assert.True(r.Counts_Are(1, 0))
            ' Closing the manager must log its site's disconnect and bring the manager count back
            ' to zero.
            m.Close()
            Assert.True(r.Wait_Log("Manager of " & Site(m) & " disconnected."))
            Assert.True(r.Counts_Are(0, 0))
        End Using
    End Sub

    <Fact>
    Public Sub Visitor_Talks_With_Its_Sites_Manager_Through_The_Router()
        Using r As New Router_Harness(), m As New Manager_Harness("Client_Mode", r.flash_port)
            ' Waiting for one manager first makes sure the site is registered before the visitor
            ' joins.
            Assert.True(r.Counts_Are(1, 0))
            Dim v As TcpClient = Connect(r.flash_port)
            ' Visitor messages on this port end with Chr(0).
            Send(v, "<This_Is_Client_Connection Site=""" & Site(m) & """/>" & Chr(0))
            Assert.Equal("<Server_Message Type=""2"" Op=""You_Are_Connected"" />", Read_Message(v))
            ' The manager's tab for a visitor is looked up by the visitor's local endpoint, which
            ' is the address the router sees.
            Dim ti As MineVia.Tab_Info = m.Tab(v.Client.LocalEndPoint.ToString)
            Assert.NotNull(ti)
            Assert.True(r.Counts_Are(1, 1))
            Send(v, "<Text_Message Site=""" & Site(m) & """ Text=""hello""/>" & Chr(0))
            Assert.True(m.Tab_Shows(ti, "RxMsg: hello"))
            ' A message split across reads with another visitor's between its parts, then a
            ' malformed one: each visitor's data is read on its own, and the malformed is dropped.
            Dim u As TcpClient = Connect(r.flash_port)
            Send(u, "<This_Is_Client_Connection Site=""" & Site(m) & """/>" & Chr(0))
            ' The reply to u's connect is read and thrown away.
            Read_Message(u)
            Dim tu As MineVia.Tab_Info = m.Tab(u.Client.LocalEndPoint.ToString)
            ' Only the first part of v's message is sent, with no terminator; the pause lets the
            ' router read it apart from what u sends next.
            Send(v, "<Text_Message Site=""" & Site(m) & """ Te")
            Threading.Thread.Sleep(300)
            Send(u, "<Text_Message Site=""" & Site(m) & """ Text=""from u""/>" & Chr(0))
            Assert.True(m.Tab_Shows(tu, "RxMsg: from u"))
            ' The rest of v's message has to join the earlier part and not u's data.
            Send(v, "xt=""split""/>" & Chr(0))
            Assert.True(m.Tab_Shows(ti, "RxMsg: split"))
            ' This message has an unquoted attribute and no Site; the later "after" message shows
            ' v's connection still works.
            Send(v, "<Text_Message Text=x/>" & Chr(0))
            Threading.Thread.Sleep(300)
            Send(v, "<Text_Message Site=""" & Site(m) & """ Text=""after""/>" & Chr(0))
            Assert.True(m.Tab_Shows(ti, "RxMsg: after"))
            u.Close()
            ' Closing the visitor's socket must also close its tab in the manager.
            Assert.True(Wait_For(Function() tu.closed))
            ' The selected tab picks the one visitor that SendButton sends to; sending to index 0
            ' of ToComboBox must also reach v.
            m.On_UI(Sub() m.form.MainTabControl.SelectedTab = ti.tab)
            m.Click(m.form.SendButton, "one")
            Assert.Equal("<Server_Message Type=""1"" Op=""one"" />", Read_Message(v))
            m.On_UI(Sub() m.form.ToComboBox.SelectedIndex = 0)
            m.Click(m.form.SendButton, "all")
            Assert.Equal("<Server_Message Type=""1"" Op=""all"" />", Read_Message(v))
            ' The operator closes the visitor's tab, answering Yes; the visitor still writes, and the
            ' manager still hears the router.
            m.form.BeginInvoke(New Action(Sub()
                                              ' The right-click lands 5 pixels inside the top-left
                                              ' corner of ti's tab header.
                                              Dim tr As Rectangle = m.form.MainTabControl.GetTabRect(m.form.MainTabControl.TabPages.IndexOf(ti.tab))
                                              Mouse_Click(m.form.MainTabControl, MouseButtons.Right, tr.X + 5, tr.Y + 5)
                                          End Sub))
            ' The click above is queued with BeginInvoke because it opens a modal box, which would
            ' block an Invoke. This thread then finds the box and presses Yes.
            Dim box As Form = m.Message_Box()
            box.Invoke(New Action(Sub() box.Controls.OfType(Of Button).First(Function(b) b.Text = "Yes").PerformClick()))
            Assert.True(Wait_For(Function() ti.closed))
            ' The visitor still sends after its tab closes. The next visitor connects fine, so the
            ' router is still serving the site.
            Send(v, "<Text_Message Site=""" & Site(m) & """ Text=""still here""/>" & Chr(0))
            Using w As TcpClient = Connect(r.flash_port)
                Send(w, "<This_Is_Client_Connection Site=""" & Site(m) & """/>" & Chr(0))
                Assert.Equal("<Server_Message Type=""2"" Op=""You_Are_Connected"" />", Read_Message(w))
            End Using
            v.Close()
            Assert.True(Wait_For(Function() ti.closed))
            ' Closing v brings the session count back to zero.
            Assert.True(r.Counts_Are(1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub Asp_Message_On_The_Routers_Port_Reaches_The_Manager()
        Using r As New Router_Harness(), m As New Manager_Harness("Client_Mode", r.flash_port)
            Assert.True(r.Counts_Are(1, 0))
            Using c As TcpClient = Connect(r.asp_port)
                ' Messages on the ASP port have no Chr(0), and the connection closes right after
                ' sending.
                Send(c, "<X IP=""10.0.0.5"" Site=""" & Site(m) & """ OpType=""1"" Cookie_Id=""A1"" Link=""about.html"" Args=""""/>")
            End Using
            Assert.True(m.Wait_Log("RxClick from 10.0.0.5: about.html"))
        End Using
    End Sub

    <Fact>
    Public Sub Messages_For_A_Site_Without_Manager_Are_Refused_And_Printed()
        Using r As New Router_Harness()
            Using v As TcpClient = Connect(r.flash_port)
                Send(v, "<This_Is_Client_Connection Site=""http://nowhere/x""/>" & Chr(0))
                ' With no manager for the site, the visitor is disconnected without a reply.
                Assert.Equal(0, v.GetStream().Read(New Byte(9) {}, 0, 10))
                Assert.True(r.Wait_Log("Rejected Client connection from " & v.Client.LocalEndPoint.ToString & " because Manager of site http://nowhere/x is absent."))
            End Using
            Using c As TcpClient = Connect(r.asp_port)
                Send(c, "<X IP=""10.0.0.5"" Site=""http://nowhere/x"" OpType=""1""/>")
            End Using
            Assert.True(r.Wait_Log("ASP msg dropped, Manager is absent for Site http://nowhere/x"))
            ' Neither refused connection was counted.
            Assert.True(r.Counts_Are(0, 0))
        End Using
    End Sub
End Class
