Imports MineVia

''' <summary>
''' A folder of its own to run MineVia's code from, holding a copy of the shipped database, with
''' Nickname_DB's shared connection not yet opened on it.
''' </summary>
Public Class Run_Folder
    Implements IDisposable

    Public dir As String = Path.Combine(Path.GetTempPath(), "minevia-" & Guid.NewGuid().ToString("N"))
    Protected src As String = Path.Combine(Path.GetDirectoryName(GetType(Run_Folder).Assembly.Location), "../../../../002_MineVia/src")
    Private Shared ReadOnly old_dir As String = Directory.GetCurrentDirectory()

    Shared Sub New()
        ' For what a closing window still logs once its folder is gone.
        Directory.CreateDirectory(Path.Combine(old_dir, "data"))
    End Sub

    Sub New()
        Directory.CreateDirectory(dir & "/icons")
        Directory.CreateDirectory(dir & "/data")
        File.Copy(src & "/data/FBFBServer.mdb", dir & "/data/FBFBServer.mdb")
        Directory.SetCurrentDirectory(dir)
        GetType(Nickname_DB).GetField("connection", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>Runs the SQL through Nickname_DB and gives each row's columns joined by "|".</summary>
    Public Function Query(ByVal sql As String, ParamArray columns() As String) As List(Of String)
        Dim command = Nickname_DB.get_new_command()
        command.CommandText = sql
        Dim reader = command.ExecuteReader()
        Dim rows As New List(Of String)
        While reader.Read()
            rows.Add(String.Join("|", columns.Select(Function(c) CStr(reader(c)))))
        End While
        Return rows
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(old_dir)
        ' A window that is closing may still write its log here meanwhile.
        Wait_For(Function()
                     Try
                         Directory.Delete(dir, True)
                     Catch ex As IOException
                     End Try
                     Return Not Directory.Exists(dir)
                 End Function)
    End Sub
End Class

''' <summary>
''' Runs MineVia's main window as the program does: from a Run_Folder that also holds the ini and
''' the icon, on the tests' UI thread, beside the web service stand-in.
''' </summary>
Public Class Manager_Harness
    Inherits Run_Folder

    Public form As Manager_Main_Form
    Public ws As FB_WS_Stand_In.Service
    Public flash_port As Integer = Free_Port(), asp_port As Integer = Free_Port(), ws_port As Integer = Free_Port()

    Sub New(Optional ByVal mode As String = "Server_Mode", Optional ByVal router_port As Integer = 0, Optional ByVal start_ws As Boolean = True)
        ' The program takes its first argument as the account; here that is the test host's.
        Dim args As String() = Environment.GetCommandLineArgs()
        Dim prefix As String = If(args.Length > 1, args(1) & "_", "")
        File.Copy(src & "/icons/MineVia.ico", dir & "/icons/" & prefix & "MineVia.ico")
        If mode = "Client_Mode" Then flash_port = router_port
        File.WriteAllLines(dir & "/" & prefix & "MineVia.ini", {"http://localhost:" & ws_port, "ASP", "demo", mode, _
                           flash_port.ToString, asp_port.ToString, "60", "On", "127.0.0.1", "lang=he"})
        Manager_Main_Form.ht_by_ip_port.Clear()
        ws = New FB_WS_Stand_In.Service(ws_port)
        If start_ws Then ws.Start()
        form = Run_Window(Function() New Manager_Main_Form())
        ' The start report runs on a thread of its own; a test that ends before it would stop the
        ' stand-in under it.
        If start_ws Then Assert.True(Wait_Log("Success call to WebService: Report_on_Manager_Start."))
    End Sub

    Public Function On_UI(Of T)(ByVal f As Func(Of T)) As T
        Return form.Invoke(f)
    End Function

    Public Sub On_UI(ByVal a As Action)
        form.Invoke(a)
    End Sub

    Public Function Log() As String
        Return On_UI(Function() form.LogTextBox.Text)
    End Function

    Public Function Wait_Log(ByVal text As String) As Boolean
        Return Wait_For(Function() Log().Contains(text))
    End Function

    ''' <summary>A visitor connected to the flash port, once its tab is open.</summary>
    Public Function Visitor(ByRef key As String) As TcpClient
        Dim c As TcpClient = Connect(flash_port)
        key = c.Client.LocalEndPoint.ToString
        Assert.NotNull(Tab(key))
        Return c
    End Function

    ''' <summary>One message from the site's ASP page, on a connection of its own.</summary>
    Public Sub Asp(ByVal msg As String)
        Using c As TcpClient = Connect(asp_port)
            Send(c, msg)
        End Using
    End Sub

    Public Function Tab(ByVal ip_port As String) As Tab_Info
        Wait_For(Function() Manager_Main_Form.ht_by_ip_port(ip_port) IsNot Nothing)
        Return Manager_Main_Form.ht_by_ip_port(ip_port)
    End Function

    Public Function Tab_Shows(ByVal ti As Tab_Info, ByVal text As String) As Boolean
        Return Wait_For(Function() On_UI(Function() ti.text_box.Text).Contains(text))
    End Function

    ''' <summary>Types into the input box and clicks a button, as the operator does.</summary>
    Public Sub Click(ByVal button As Button, Optional ByVal input As String = Nothing)
        On_UI(Sub()
                  If input IsNot Nothing Then form.InputTextBox.Text = input
                  button.PerformClick()
              End Sub)
    End Sub

    ''' <summary>Clicks a button whose answer is a message box, and closes the box.</summary>
    Public Function Click_To_Box(ByVal button As Button, Optional ByVal input As String = Nothing) As Boolean
        Return Box_From(Sub() Click(button, input))
    End Function

    ''' <summary>Does, on the window's thread, what the operator does whose answer is a message box, and closes the box.</summary>
    Public Function Box_From(ByVal action As Action) As Boolean
        form.BeginInvoke(action)
        Dim box As Form = Message_Box()
        If box Is Nothing Then Return False
        box.Invoke(New Action(AddressOf box.Close))
        Return Wait_For(Function() form.Enabled)
    End Function

    ''' <summary>The message box the program shows from any thread, once it is open and modal.</summary>
    Public Function Message_Box() As Form
        Dim box As Form = Nothing
        Wait_For(Function()
                     box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name.Contains("MessageBox") AndAlso f.Visible AndAlso f.Modal)
                     Return box IsNot Nothing
                 End Function)
        Return box
    End Function

    Public Sub Close()
        Close_Window(form)
    End Sub

    Public Overrides Sub Dispose()
        Close()
        ws.Stop()
        MyBase.Dispose()
    End Sub
End Class
