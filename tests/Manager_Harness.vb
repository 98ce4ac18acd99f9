Imports MineVia

''' <summary>
''' Runs MineVia's main window as the program does: from a folder of its own holding the ini, the
''' icon and the data folder, on a UI thread of its own, beside the web service stand-in.
''' </summary>
Public Class Manager_Harness
    Implements IDisposable

    Public form As Manager_Main_Form
    Public ws As FB_WS_Stand_In.Service
    Public flash_port As Integer = Free_Port(), asp_port As Integer = Free_Port(), ws_port As Integer = Free_Port()
    Public dir As String = Path.Combine(Path.GetTempPath(), "minevia-" & Guid.NewGuid().ToString("N"))
    Private ui As Threading.Thread
    Private shown As New Threading.ManualResetEventSlim()
    Private Shared ReadOnly old_dir As String = Directory.GetCurrentDirectory()

    Sub New(Optional ByVal mode As String = "Server_Mode", Optional ByVal router_port As Integer = 0, Optional ByVal start_ws As Boolean = True)
        Dim src As String = Path.Combine(AppContext.BaseDirectory, "../../../../002_MineVia/src")
        ' The program takes its first argument as the account; here that is the test host's.
        Dim args As String() = Environment.GetCommandLineArgs()
        Dim prefix As String = If(args.Length > 1, args(1) & "_", "")
        Directory.CreateDirectory(dir & "/icons")
        Directory.CreateDirectory(dir & "/data")
        File.Copy(src & "/icons/MineVia.ico", dir & "/icons/" & prefix & "MineVia.ico")
        If mode = "Client_Mode" Then flash_port = router_port
        File.WriteAllLines(dir & "/" & prefix & "MineVia.ini", {"http://localhost:" & ws_port, "ASP", "demo", mode, _
                           flash_port.ToString, asp_port.ToString, "60", "On", "127.0.0.1", "lang=he"})
        Directory.SetCurrentDirectory(dir)
        Manager_Main_Form.ht_by_ip_port.Clear()
        ws = New FB_WS_Stand_In.Service(ws_port)
        If start_ws Then ws.Start()
        ui = New Threading.Thread(Sub()
                                      form = New Manager_Main_Form()
                                      AddHandler form.Shown, Sub() shown.Set()
                                      Application.Run(form)
                                  End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        Assert.True(shown.Wait(20000))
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

    Public Function Tab(ByVal ip_port As String) As Tab_Info
        Wait_For(Function() Manager_Main_Form.ht_by_ip_port(ip_port) IsNot Nothing)
        Return Manager_Main_Form.ht_by_ip_port(ip_port)
    End Function

    ''' <summary>Types into the input box and clicks a button, as the operator does.</summary>
    Public Sub Click(ByVal button As Button, Optional ByVal input As String = Nothing)
        On_UI(Sub()
                  If input IsNot Nothing Then form.InputTextBox.Text = input
                  button.PerformClick()
              End Sub)
    End Sub

    ''' <summary>The message box the program shows from any thread, once it is open.</summary>
    Public Function Message_Box() As Form
        Dim box As Form = Nothing
        Wait_For(Function()
                     box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) TypeOf f IsNot Manager_Main_Form)
                     Return box IsNot Nothing
                 End Function)
        Return box
    End Function

    Public Sub Close()
        If Not form.IsDisposed Then form.BeginInvoke(New Action(AddressOf form.Close))
        Assert.True(ui.Join(20000))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If ui.IsAlive Then Close()
        ws.Stop()
        Directory.SetCurrentDirectory(old_dir)
        Directory.Delete(dir, True)
    End Sub
End Class
