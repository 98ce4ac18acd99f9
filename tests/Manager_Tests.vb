Imports MineVia

''' <summary>MineVia in Server_Mode: visitors connect to the manager itself.</summary>
Public Class Manager_Server_Mode_Tests
    Implements IDisposable

    Private m As New Manager_Harness()

    Public Sub Dispose() Implements IDisposable.Dispose
        m.Dispose()
    End Sub

    <Fact>
    Public Sub Start_Opens_The_Window_For_The_Site_And_Listens()
        ' The ports in the expected log line are the ones the harness wrote into the ini.
        Assert.True(m.Wait_Log("Listening on TCP ports, Flash:" & m.flash_port & " Asp:" & m.asp_port & "."))
        Assert.Contains("FB Manager for site http://localhost:" & m.ws_port & "/demo", m.Log())
        ' The title is built from the web service's host and port and the "demo" account from the
        ' ini.
        Assert.Equal("FB Manager - localhost:" & m.ws_port & " - demo", m.On_UI(Function() m.form.Text))
    End Sub

    <Fact>
    Public Sub Visitor_Gets_A_Tab_And_A_Cookie_And_Is_Heard_Until_It_Leaves()
        Dim key As String = Nothing
        Dim c As TcpClient = m.Visitor(key)
        Dim ti As Tab_Info = m.Tab(key)
        ' The tab is named by the visitor's address without its port.
        Assert.Equal("127.0.0.1", m.On_UI(Function() ti.tab.Text))
        Send(c, "<Flash_Cookie Id=""""/>" & Chr(0))
        ' An empty Id makes the manager answer with a type 4 message whose cookie starts with the
        ' account name, "demo-".
        Assert.StartsWith("<Server_Message Type=""4"" Flash_Cookie=""demo-", Read_Message(c))
        For Each text As String In {"one", "two"}
            Send(c, "<Text_Message Text=""" & text & """/>" & Chr(0))
            Assert.True(m.Tab_Shows(ti, "RxMsg: " & text))
        Next
        c.Close()
        Assert.True(Wait_For(Function() ti.closed))
        ' An unnamed visitor is named by its address, which holds zeros here; dots alone are none.
        Assert.True(m.Wait_Log("Client Disconnected from " & key))
        Assert.False(Utils.Is_IP("..."))
    End Sub

    <Fact>
    Public Sub Operator_Sends_To_The_Selected_Visitor_Or_To_Everyone_But_Not_Nothing()
        Dim ka As String = Nothing, kb As String = Nothing
        Dim a As TcpClient = m.Visitor(ka), b As TcpClient = m.Visitor(kb)
        ' Selecting b's tab makes SendButton send to b alone; a reads nothing until the send to
        ' everyone.
        m.On_UI(Sub() m.form.MainTabControl.SelectedTab = m.Tab(kb).tab)
        m.Click(m.form.SendButton, "hello")
        Assert.Equal("<Server_Message Type=""1"" Op=""hello"" />", Read_Message(b))
        m.Click(m.form.LinkUpButton, "page.html")
        Assert.Equal("<Server_Message Type=""3"" linkType = ""Page"" Link=""page.html"" Target="""" />", Read_Message(b))
        ' ToComboBox index 0 sends to everyone, which is why both a and b then read the same type
        ' 1 message.
        m.On_UI(Sub() m.form.ToComboBox.SelectedIndex = 0)
        m.Click(m.form.SendButton, "all")
        Assert.Equal("<Server_Message Type=""1"" Op=""all"" />", Read_Message(a))
        Assert.Equal("<Server_Message Type=""1"" Op=""all"" />", Read_Message(b))
        ' No new input is typed this time. The click must bring up a message box, and a.Available
        ' of 0 shows that no bytes reached a.
        Assert.True(m.Click_To_Box(m.form.SendButton))
        Assert.Equal(0, a.Available)
        a.Close() : b.Close()
        ' Tab waits up to 5 s for an entry to appear, so each check of a removed tab takes that
        ' long before it returns Nothing.
        Assert.True(Wait_For(Function() m.Tab(ka) Is Nothing AndAlso m.Tab(kb) Is Nothing))
    End Sub
End Class

''' <summary>The manager's reports to its site's web service.</summary>
Public Class Web_Service_Report_Tests

    <Fact>
    Public Sub Start_And_Exit_Reports_Reach_The_Web_Service()
        Using m As New Manager_Harness()
            Assert.True(m.Wait_Log("Success call to WebService: Report_on_Manager_Start."))
            Assert.Equal(",Server_Mode,http://localhost:" & m.ws_port & ",127.0.0.1," & m.flash_port & "," & m.asp_port & _
                         ",TCP,60,On" & vbNewLine & "lang=he", m.ws.Running("demo"))
            m.Close()
            ' This is checked right after Close returns, with no wait, so the exit report must
            ' already have removed "demo" by the time the window is disposed.
            Assert.False(m.ws.Running.ContainsKey("demo"))
        End Using
    End Sub

    <Fact>
    Public Sub Failed_Start_Report_Shows_The_Box_And_Exits()
        Using m As New Manager_Harness(start_ws:=False)
            Dim box As Form = m.Message_Box()
            Assert.NotNull(box)
            box.Invoke(New Action(AddressOf box.Close))
            ' Closing the box must end the program's window.
            Assert.True(Wait_For(Function() m.form.IsDisposed))
        End Using
    End Sub
End Class
