' Sockets on loopback for the tests. Socket_Server.i is Shared, so tests must not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers
    Public Function Free_Port() As Integer
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return port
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

    Public Function Read_Message(ByVal c As TcpClient) As String
        Return Text.Encoding.UTF8.GetString(Read_Until_Zero(c)).TrimEnd(Chr(0))
    End Function
    ''' <summary>Makes the window on a UI thread of its own and runs it as the program does; gives it once shown.</summary>
    Public Function Run_Window(Of T As Form)(ByVal make As Func(Of T)) As T
        Dim form As T = Nothing
        Dim shown As New Threading.ManualResetEventSlim()
        Dim failed As Exception = Nothing
        Dim ui As New Threading.Thread(Sub()
                                           Try
                                               form = make()
                                           Catch ex As Exception
                                               failed = ex
                                               shown.Set()
                                               Return
                                           End Try
                                           AddHandler form.Shown, Sub() shown.Set()
                                           Application.Run(form)
                                       End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Assert.True(shown.Wait(20000))
        If failed IsNot Nothing Then Throw New Exception("The window could not be made", failed)
        Return form
    End Function

    ''' <summary>
    ''' Closes the window as its close button does. Mono's message loop on a thread of its own may
    ''' stay waiting once its window has gone, so the closed window is what is waited for.
    ''' </summary>
    Public Sub Close_Window(ByVal form As Form)
        If Not form.IsDisposed Then form.BeginInvoke(New Action(AddressOf form.Close))
        Assert.True(Wait_For(Function() form.IsDisposed))
    End Sub
End Module
