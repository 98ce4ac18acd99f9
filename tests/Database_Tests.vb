Imports MineVia

''' <summary>Nickname_DB's cookie bookkeeping and lookups, on a copy of the shipped database.</summary>
Public Class Nickname_DB_Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own database folder, which Dispose releases after the test.
    ''' </summary>
    Private db As New Run_Folder()
    ''' <summary>
    ''' The visitor's address. Named users are stored with it, without the port.
    ''' </summary>
    Const IP As String = "10.0.0.5"

    Public Sub Dispose() Implements IDisposable.Dispose
        db.Dispose()
    End Sub

    ''' <summary>
    ''' Each location row reads "User_ID|asp_cookie|flash_cookie|Hits|Obsolete". For example,
    ''' "0||F1|1|False" means no user, no asp cookie, flash cookie F1, one hit, still active.
    ''' </summary>
    Private Function Locations() As List(Of String)
        Return db.Query("SELECT * FROM tblUsersLocation ORDER BY ID", "User_ID", "asp_cookie", "flash_cookie", "Hits", "Obsolete")
    End Function

    <Fact>
    Public Sub New_Visitor_Is_Recorded_And_Counted_When_It_Returns()
        Nickname_DB.handle_Received_Cookie(IP, "", "F1", Nothing)
        Assert.Equal({"0||F1|1|False"}, Locations())
        Nickname_DB.handle_Received_Cookie(IP, "", "F1", Nothing)
        ' A second report of the same cookie raises Hits from 1 to 2 and adds no row.
        Assert.Equal({"0||F1|2|False"}, Locations())
        ' Visitors known by their asp cookie alone leave each other's rows active.
        Nickname_DB.handle_Received_Cookie(IP, "A1", "", Nothing)
        Nickname_DB.handle_Received_Cookie(IP, "A2", "", Nothing)
        ' Each of the two asp-only cookies gets its own row, both still active.
        Assert.Equal({"0||F1|2|False", "0|A1||1|False", "0|A2||1|False"}, Locations())
    End Sub

    <Fact>
    Public Sub Named_Visitor_Holds_Each_Of_Its_Cookies_And_Is_Found_By_Them()
        Nickname_DB.handle_Received_Cookie(IP, "A1", "F1", Nothing)
        ' The IP is given with a port, but tblUsers keeps only the address, as the next line
        ' checks.
        Nickname_DB.assign_Nickname("Dana", IP & ":5000", "A1", "F1")
        Assert.Equal({"1|Dana|" & IP}, db.Query("SELECT * FROM tblUsers", "ID", "Nickname", "IP"))
        Assert.Equal({"1|A1|F1|1|False"}, Locations())
        ' A second cookie of the same visitor: one user, two locations.
        Nickname_DB.handle_Received_Cookie(IP, "", "F2", Nothing)
        Nickname_DB.assign_Nickname("Dana", IP & ":5001", Nothing, "F2")
        ' A second flash cookie named the same adds a location row for user 1 and no second user.
        Assert.Equal({"1|A1|F1|1|False", "1||F2|1|False"}, Locations())
        Assert.Single(db.Query("SELECT * FROM tblUsers", "ID"))
        Assert.Equal("Dana", New Nickname_DB().get_Nickname_by_flash_cookie("F2"))
        Assert.Equal("Dana", Nickname_DB.get_Nickname_by_asp_cookie("A1"))
        Dim by_asp As Integer, by_flash As Integer
        ' Either cookie is enough for a match: a known asp cookie with an unknown flash cookie,
        ' then the reverse. Each call sets its ByRef argument to 1.
        Assert.Equal("Dana", Nickname_DB.get_Nickname_by_Cookie("A1", "F9", by_asp))
        Assert.Equal("Dana", Nickname_DB.get_Nickname_by_Cookie("A9", "F1", by_flash))
        Assert.Equal({1, 1}, {by_asp, by_flash})
        Assert.Equal("A1", Nickname_DB.get_asp_cookie_by_flash_cookie("F1"))
        Assert.Equal("F1", Nickname_DB.get_flash_cookie_by_asp_cookie("A1"))
        Assert.False(Nickname_DB.Is_Male_by_Nickname("Dana"))
        ' An unknown cookie yields Nothing, not an empty name.
        Assert.Null(New Nickname_DB().get_Nickname_by_flash_cookie("F9"))
        ' Named by its asp cookie alone, beside another visitor with no flash cookie.
        Nickname_DB.handle_Received_Cookie(IP, "A3", "", Nothing)
        Nickname_DB.handle_Received_Cookie(IP, "A4", "", Nothing)
        Nickname_DB.assign_Nickname("Noa", IP & ":5002", "A3", Nothing)
        ' Naming by asp cookie alone sets A3's row to user 2 and leaves A4's row at user 0.
        Assert.Equal({"1|A1|F1|1|False", "1||F2|1|False", "2|A3||1|False", "0|A4||1|False"}, Locations())
    End Sub

    <Fact>
    Public Sub Changed_Asp_Cookie_Retires_The_Old_Location()
        Nickname_DB.handle_Received_Cookie(IP, "A1", "F1", Nothing)
        Nickname_DB.assign_Nickname("Dana", IP & ":5000", "A1", "F1")
        ' The same flash cookie now comes with a new asp cookie and a name. The old row is marked
        ' Obsolete and a new active row is added.
        Nickname_DB.handle_Received_Cookie(IP, "A2", "F1", "Dana")
        Assert.Equal({"1|A1|F1|1|True", "1|A2|F1|1|False"}, Locations())
        Assert.Equal("A2", Nickname_DB.get_asp_cookie_by_flash_cookie("F1"))
        ' The retired asp cookie no longer leads to a name.
        Assert.Null(Nickname_DB.get_Nickname_by_asp_cookie("A1"))
    End Sub

    <Fact>
    Public Sub Messages_Adapter_Saves_Added_Changed_And_Deleted_Rows()
        Dim adapter As New FBFBServerDataSetTableAdapters.tblMessagesTableAdapter With {.ClearBeforeFill = True}
        Dim ds As New FBFBServerDataSet()
        ' The copied database starts with no messages, so Fill returns 0.
        Assert.Equal(0, adapter.Fill(ds.tblMessages))
        ' Only four values are given, so params takes its default "".
        ds.tblMessages.Rows.Add(Nothing, "Hello", "hi", "Msg_Blue")
        ds.tblMessages.Rows.Add(Nothing, "Bye", "bye", "Msg_Blue", "x")
        ' Two inserts, one affected row each.
        Assert.Equal(2, adapter.Update(ds.tblMessages))
        ds.tblMessages.Rows(0)("Text") = "Hello there"
        ' Row ID 2 is only marked Deleted here. Update removes it.
        ds.tblMessages.Rows(1).Delete()
        ds.tblMessages.Rows.Add(Nothing, "Away", "away", "UnAvMsg", "")
        ' One update, one delete and one insert: 3 affected rows.
        Assert.Equal(3, adapter.Update(ds.tblMessages))
        Dim again As New FBFBServerDataSet()
        ' A fresh data set reads back IDs 1 and 3. The insert after the deletion got 3.
        Assert.Equal(2, adapter.Fill(again.tblMessages))
        ' An empty params shows as the trailing "|" of each joined row.
        Assert.Equal({"1|Hello there|hi|Msg_Blue|", "3|Away|away|UnAvMsg|"}, _
                     again.tblMessages.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub
End Class

''' <summary>The manager's jobs that rest on the database, in Server_Mode.</summary>
Public Class Manager_Database_Jobs_Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own manager harness, disposed after the test.
    ''' </summary>
    Private m As New Manager_Harness()

    Public Sub Dispose() Implements IDisposable.Dispose
        m.Dispose()
    End Sub

    ''' <summary>
    ''' key is filled by m.Visitor. The cookie element ends with Chr(0), which closes each message
    ''' on the visitor connection.
    ''' </summary>
    Private Function Cookie_Visitor(ByRef key As String, ByVal cookie As String) As TcpClient
        Dim c As TcpClient = m.Visitor(key)
        Send(c, "<Flash_Cookie Id=""" & cookie & """/>" & Chr(0))
        Return c
    End Function

    ''' <summary>
    ''' Rows go into tblMessages through the adapter, in the order Text, Title, Type, params, before
    ''' the form reads them.
    ''' </summary>
    Private Sub Add_Messages(ByVal ParamArray rows()() As String)
        Dim ds As New FBFBServerDataSet()
        For Each row As String() In rows
            ds.tblMessages.Rows.Add(Nothing, row(0), row(1), row(2), row(3))
        Next
        Dim adapter As New FBFBServerDataSetTableAdapters.tblMessagesTableAdapter()
        adapter.Update(ds.tblMessages)
    End Sub

    <Fact>
    Public Sub Visitor_With_A_Cookie_Is_Greeted_And_Recorded()
        Dim key As String = Nothing
        Dim c As TcpClient = Cookie_Visitor(key, "F1")
        Assert.Equal("<Server_Message Type=""2"" Op=""Operation.Message"" Text=""שלום וברוכים הבאים""  />", Read_Message(c))
        ' Wait_For, because the location row is expected to show up after the greeting has
        ' arrived.
        Assert.True(Wait_For(Function() m.Query("SELECT * FROM tblUsersLocation", "IP", "flash_cookie", "Hits").Contains("127.0.0.1|F1|1")))
    End Sub

    <Fact>
    Public Sub Relate_Name_Names_The_Visitor_Who_Is_Greeted_By_It_On_Return()
        Dim key As String = Nothing
        Dim c As TcpClient = Cookie_Visitor(key, "F1")
        Read_Message(c)
        Dim ti As Tab_Info = m.Tab(key)
        m.On_UI(Sub() m.form.MainTabControl.SelectedTab = ti.tab)
        Assert.True(m.Click_To_Box(m.form.RelateNameButton, " "))
        m.Click(m.form.RelateNameButton, "Dana")
        Assert.Equal("Dana", m.On_UI(Function() ti.tab.Text))
        ' The join shows the new name tied to the visitor's flash cookie.
        Assert.Equal({"Dana|F1"}, m.Query("SELECT U.Nickname, UL.flash_cookie FROM tblUsers As U Inner Join tblUsersLocation As UL On U.ID = UL.User_ID", "Nickname", "flash_cookie"))
        c.Close()
        ' The tab must be closed before the same cookie reconnects.
        Assert.True(Wait_For(Function() ti.closed))
        c = Cookie_Visitor(key, "F1")
        ' The returning visitor's greeting carries the name, and the tab title is set back to it.
        Assert.Equal("<Server_Message Type=""2"" Op=""Operation.Message"" Text=""שלום Dana ברוך שובך""  />", Read_Message(c))
        Assert.True(Wait_For(Function() m.On_UI(Function() m.Tab(key).tab.Text) = "Dana"))
    End Sub

    <Fact>
    Public Sub Asp_Messages_Reach_The_Visitor_Identified_By_Its_Cookies()
        Dim key As String = Nothing, other As String = Nothing
        Dim c As TcpClient = Cookie_Visitor(key, "F1")
        Read_Message(c)
        Dim ti As Tab_Info = m.Tab(key)
        ' A click under a cookie that no visitor holds is no visitor's, not that of one with no cookie.
        m.Visitor(other)
        ' Cookie A9 belongs to no tab, so the click is only logged against the IP.
        m.Asp("<X IP=""127.0.0.1"" Site=""s"" OpType=""1"" Cookie_Id=""A9"" Link=""about.html"" Args=""""/>")
        Assert.True(m.Wait_Log("RxClick from 127.0.0.1: about.html"))
        ' Link "Flash_Cookie" with Args "F1" ties asp cookie A1 to the tab whose visitor sent
        ' flash cookie F1.
        m.Asp("<X IP=""127.0.0.1"" Site=""s"" OpType=""1"" Cookie_Id=""A1"" Link=""Flash_Cookie"" Args=""F1""/>")
        Assert.True(Wait_For(Function() ti.asp_cookie = "A1"))
        m.Asp("<X IP=""127.0.0.1"" Site=""s"" OpType=""1"" Cookie_Id=""A1"" Link=""products.html"" Args=""id=7""/>")
        ' Later clicks under A1 show in that tab, with their Args in braces.
        Assert.True(m.Tab_Shows(ti, "RxClick: products.html {id=7}"))
        m.Asp("<X IP=""127.0.0.1"" Site=""s"" OpType=""2"" Cookie_Id=""A1"" UserName=""dana1"" FirstName=""Dana"" LastName=""Levi"" Gender=""F"" " & _
              "LivingArea=""North"" BelifStatus="""" Occupation=""Dev"" Hobbies=""chess"" MaritalStatus="""" Age=""30"" Email=""d@example.com""/>")
        ' OpType 2 carries the visitor's details, shown in the tab as name=value lines.
        Assert.True(m.Tab_Shows(ti, "RxInfo from 127.0.0.1:" & vbCrLf & " user_name=dana1"))
        c.Close()
    End Sub

    <Fact>
    Public Sub Unavailable_Tells_Everyone_And_Each_Newcomer()
        Dim ka As String = Nothing, kb As String = Nothing
        Dim a As TcpClient = m.Visitor(ka)
        m.On_UI(Sub() m.form.UnavailableCheckBox.Checked = True)
        ' With no UnAvMsg row saved, checking Unavailable sends a built-in text to the connected
        ' visitor.
        Assert.Contains("Text=""אני לא זמין כרגע. ניתן להשאיר לי הודעות בצ'אט. תודה, דני""", Read_Message(a))
        m.On_UI(Sub() m.form.UnavailableCheckBox.Checked = False)
        Assert.Contains("Text=""חזרתי. אני כאן""", Read_Message(a))
        Add_Messages({"Away till noon", "away", "UnAvMsg", ""})
        m.On_UI(Sub() m.form.UnavailableCheckBox.Checked = True)
        ' Once a UnAvMsg row exists, its Text replaces the built-in one.
        Assert.Contains("Text=""Away till noon""", Read_Message(a))
        Dim b As TcpClient = m.Visitor(kb)
        ' A newcomer connecting while Unavailable is checked is expected to get the same text. The
        ' longer timeout gives it time to arrive.
        b.ReceiveTimeout = 12000
        Assert.Equal("<Server_Message Type=""2"" Op=""Operation.Message"" Text=""Away till noon""/>", Read_Message(b))
    End Sub

    <Fact>
    Public Sub Msg_Select_Sends_A_Row_By_Its_Type_Copies_It_And_Saves_Edits()
        ' One row per Type: Msg_Blue, Q_Combo with options in params, Link with its target in
        ' params, Cmd with its arguments in params, and one with an empty Type.
        Add_Messages({"Hi there", "hi", "Msg_Blue", ""}, {"Which?", "q", "Q_Combo", "Yes; No"}, _
                     {"page.html", "go", "Link", "_top"}, {"alert", "showTitle", "Cmd", "x"}, {"odd", "x", "", ""})
        Dim key As String = Nothing
        Dim c As TcpClient = m.Visitor(key)
        m.On_UI(Sub() m.form.MainTabControl.SelectedTab = m.Tab(key).tab)
        m.Click(m.form.MsgListSelectButton)
        Dim cmsf As CustomMsgSelectForm = m.form.cmsf
        Dim grid As DataGridView = cmsf.TblMessagesDataGridView
        ' A click as the grid gets it from the mouse, at the middle of the row's header.
        Dim header_click = Sub(row As Integer, button As MouseButtons)
                               m.On_UI(Sub()
                                           Dim r As Rectangle = grid.GetRowDisplayRectangle(row, False)
                                           Mouse_Click(grid, button, grid.RowHeadersWidth \ 2, r.Y + r.Height \ 2)
                                       End Sub)
                           End Sub
        header_click(0, MouseButtons.Left)
        Assert.Equal("<Server_Message Type=""2"" Op=""Operation.Message"" Text=""Hi there""  />", Read_Message(c))
        header_click(1, MouseButtons.Left)
        ' "Yes; No" is split at ";" and trimmed, giving Op1="Yes" and Op2="No".
        Assert.Equal("<Server_Message Type=""2"" Op=""Operation.Ask.Combo"" Text=""Which?"" Op1=""Yes"" Op2=""No""  />", Read_Message(c))
        header_click(2, MouseButtons.Left)
        ' For Link, Text is the page and params the Target.
        Assert.Equal("<Server_Message Type=""3"" linkType = ""Page"" Link=""page.html"" Target=""_top"" />", Read_Message(c))
        header_click(3, MouseButtons.Left)
        ' For Cmd, Title becomes parent.<Title> and params becomes cmdArgs.
        Assert.Equal("<Server_Message Type=""5"" cmdType = ""javascript"" cmd = ""parent.showTitle"" cmdArgs = ""x""  />", Read_Message(c))
        ' A row with no Type, which the operator is told of.
        Assert.True(m.Box_From(Sub() header_click(4, MouseButtons.Left)))
        ' A right click copies the row's Text into the input box instead of sending it.
        header_click(0, MouseButtons.Right)
        Assert.Equal("Hi there", m.On_UI(Function() m.form.InputTextBox.Text))
        m.On_UI(Sub()
                    grid.Rows(0).Cells(0).Value = "Hello there"
                    cmsf.BindingNavigatorAddNewItem.PerformClick()
                    grid.CurrentCell = grid.Rows(grid.Rows.Count - 1).Cells(0)
                    grid.CurrentCell.Value = "Bye"
                    ' Saving through the navigator writes the edit and the new row before the form
                    ' closes.
                    cmsf.TblMessagesBindingNavigatorSaveItem.PerformClick()
                    cmsf.Close()
                End Sub)
        m.Click(m.form.MsgListSelectButton)
        ' After reopening, the edit is kept and the new row comes last.
        Assert.Equal({"Hello there", "Which?", "page.html", "alert", "odd", "Bye"}, _
                     m.On_UI(Function() m.form.cmsf.FBFBServerDataSet.tblMessages.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Text"))).ToArray()))
    End Sub
End Class
