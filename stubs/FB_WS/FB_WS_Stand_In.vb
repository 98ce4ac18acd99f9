' Stand-in for the site's SOAP web service (FB_WS.asmx, or ws.php), which can't be had here. It
' listens on this machine at the port given on its command line and answers the two operations
' the manager calls, SOAP 1.1 document/literal wrapped in namespace http://www.obrezo.example/:
' Report_on_Manager_Start(SubSite, conf_lines) adds or replaces the sub-site's running manager and
' its configuration, Report_on_Manager_Exit(SubSite) removes it. Each report and the running list
' are printed. Any other request gets a SOAP fault.
Imports System.Net
Imports System.Xml

Public Class Service

    Const WS_NS As String = "http://www.obrezo.example/"
    Const SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"

    ''' <summary>The sub-sites that have a running manager, with the configuration each reported.</summary>
    Public ReadOnly Running As New Concurrent.ConcurrentDictionary(Of String, String)
    Private listener As New HttpListener

    Public Sub New(ByVal port As Integer)
        listener.Prefixes.Add("http://localhost:" & port & "/")
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim s As New Service(CInt(args(0)))
        s.Start()
        Console.WriteLine("Web service stand-in listening on port " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        listener.Start()
        listener.BeginGetContext(AddressOf On_Request, Nothing)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub On_Request(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = listener.EndGetContext(ar)
        Catch ex As Exception
            Return ' stopped
        End Try
        listener.BeginGetContext(AddressOf On_Request, Nothing)
        Dim status As Integer = 200
        Dim body As String
        Try
            Dim request As New XmlDocument
            request.Load(ctx.Request.InputStream)
            Dim ns As New XmlNamespaceManager(request.NameTable)
            ns.AddNamespace("soap", SOAP_NS)
            Dim op As XmlElement = request.SelectSingleNode("/soap:Envelope/soap:Body/*", ns)
            body = "<" & op.LocalName & "Response xmlns=""" & WS_NS & """ />"
            If op.NamespaceURI <> WS_NS Then Throw New Exception("Unknown namespace " & op.NamespaceURI)
            Select Case op.LocalName
                Case "Report_on_Manager_Start"
                    Dim sub_site As String = op("SubSite", WS_NS).InnerText
                    Running(sub_site) = op("conf_lines", WS_NS).InnerText
                    Console.WriteLine("Manager started: " & sub_site & vbNewLine & Running(sub_site))
                Case "Report_on_Manager_Exit"
                    Dim sub_site As String = op("SubSite", WS_NS).InnerText
                    Running.TryRemove(sub_site, Nothing)
                    Console.WriteLine("Manager exited: " & sub_site)
                Case Else
                    Throw New Exception("Unknown operation " & op.LocalName)
            End Select
            Console.WriteLine("Running: " & String.Join(", ", Running.Keys))
        Catch ex As Exception
            status = 500
            body = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & _
                   Global.System.Security.SecurityElement.Escape(ex.Message) & "</faultstring></soap:Fault>"
            Console.WriteLine("Fault: " & ex.Message)
        End Try
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & _
            "<soap:Envelope xmlns:soap=""" & SOAP_NS & """><soap:Body>" & body & "</soap:Body></soap:Envelope>")
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub
End Class
