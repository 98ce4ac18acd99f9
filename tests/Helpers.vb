' Sockets on loopback for the tests. Socket_Server.i is Shared, so tests must not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    Private last_port As Integer = New Random().Next(20000, 30000)

    ''' <summary>
    ''' A port that is free now, below the range the system hands to outgoing connections, so that
    ''' no connection made meanwhile takes it before the program listens on it.
    ''' </summary>
    Public Function Free_Port() As Integer
        Do
            last_port += 1
            Dim l As New TcpListener(Net.IPAddress.Any, last_port)
            Try
                l.Start()
                l.Stop()
                Return last_port
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ''' <summary>Waits up to 5 s for the condition.</summary>
    Public Function Wait_For(ByVal cond As Func(Of Boolean)) As Boolean
        For n As Integer = 1 To 100
            If cond() Then Return True
            Threading.Thread.Sleep(50)
        Next
        Return cond()
    End Function

    Public Function Connect(ByVal port As Integer) As TcpClient
        Dim c As New TcpClient()
        c.Connect("127.0.0.1", port)
        c.ReceiveTimeout = 5000
        Return c
    End Function

    Public Sub Send(ByVal c As TcpClient, ByVal msg As String)
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(msg)
        c.GetStream().Write(b, 0, b.Length)
    End Sub

    ''' <summary>Reads bytes up to and including the next zero byte.</summary>
    Public Function Read_Until_Zero(ByVal c As TcpClient) As Byte()
        Dim l As New List(Of Byte)
        Do
            Dim b As Integer = c.GetStream().ReadByte()
            If b < 0 Then Exit Do
            l.Add(CByte(b))
            If b = 0 Then Exit Do
        Loop
        Return l.ToArray()
    End Function

    ''' <summary>A click as the control gets it from the mouse, at x, y; run on the control's thread.</summary>
    Public Sub Mouse_Click(ByVal c As Control, ByVal button As MouseButtons, ByVal x As Integer, ByVal y As Integer)
        GetType(Control).GetMethod("OnMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(c, {New MouseEventArgs(button, 1, x, y, 0)})
    End Sub

    Public Function Read_Message(ByVal c As TcpClient) As String
        Return Text.Encoding.UTF8.GetString(Read_Until_Zero(c)).TrimEnd(Chr(0))
    End Function

    <Runtime.InteropServices.DllImport("libX11")>
    Private Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' The one UI thread of the test process. Mono's windows open the display once per process, so
    ''' the thread starts once the display answers; and Mono's message loops on several threads can
    ''' sleep through an Invoke, so every window runs here, with a timer that keeps the loop awake.
    ''' </summary>
    Private ReadOnly ui As New Lazy(Of Control)(AddressOf Start_UI)
    Private ui_error As Exception

    Private Function Start_UI() As Control
        For n As Integer = 1 To 100
            If XOpenDisplay(IntPtr.Zero) <> IntPtr.Zero Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Dim c As Control = Nothing, failed As Exception = Nothing
        Dim ready As New Threading.ManualResetEventSlim()
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              c = New Control()
                                              c.CreateControl()
                                          Catch ex As Exception
                                              failed = ex
                                              ready.Set()
                                              Return
                                          End Try
                                          Dim awake As New Timer With {.Interval = 50, .Enabled = True}
                                          AddHandler Application.ThreadException, Sub(o, e) ui_error = e.Exception
                                          ready.Set()
                                          Application.Run()
                                      End Sub)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.Wait()
        If failed IsNot Nothing Then Throw New Exception("No window can be made", failed)
        Return c
    End Function

    ''' <summary>Makes the window on the UI thread and shows it there; gives it once shown.</summary>
    Public Function Run_Window(Of T As Form)(ByVal make As Func(Of T)) As T
        Dim shown As New Threading.ManualResetEventSlim()
        Dim form As T = ui.Value.Invoke(make)
        AddHandler form.Shown, Sub() shown.Set()
        ui.Value.BeginInvoke(New Action(AddressOf form.Show))
        Assert.True(shown.Wait(20000))
        Return form
    End Function

    ''' <summary>
    ''' Closes the window as its close button does, and waits for it to be gone. What the window's
    ''' code threw on the UI thread meanwhile fails the test.
    ''' </summary>
    Public Sub Close_Window(ByVal form As Form)
        If Not form.IsDisposed Then form.BeginInvoke(New Action(AddressOf form.Close))
        Dim closed As Boolean = Wait_For(Function() form.IsDisposed)
        Dim failed As Exception = Threading.Interlocked.Exchange(ui_error, Nothing)
        If failed IsNot Nothing Then Throw New Exception("The window's code failed", failed)
        Assert.True(closed)
    End Sub
End Module
