' Stand-ins for the servers that WelroVoTray and CommonAPIManagement talk to and that can't be had
' here: the WelroVo host, the signing device's web service, and the cloud (the link shortener and
' the web API's file route). They listen on 127.0.0.1 only, at the ports that their settings file
' names (HostServerPort, WebServicePort, the port of CloudService); the host serves that same file as
' its configuration. Every answer is made from what a route was sent and what the stand-in holds.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Standins
    Public Property Settings As JObject
    Public Property Notifications As New List(Of String)
    Public Property Logs As New List(Of String)
    Public Property Invoices As New List(Of JObject)
    Public Property Replies As New Dictionary(Of String, JObject)
    Public Property Results As New JArray
    Public Property ShortLinks As New List(Of String)
    Public Property Files As New List(Of JObject)
    Private ReadOnly Listener As New HttpListener

    Shared Sub Main(args() As String)
        Dim standins As New Standins(File.ReadAllText(If(args.Length > 0, args(0), "standins.json")))
        standins.Start()
        Console.WriteLine("Stand-ins listening on 127.0.0.1, ports {0}, {1} and {2}", standins.HostPort, standins.DevicePort, standins.CloudPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(settingsJson As String)
        Settings = JObject.Parse(settingsJson)
        For Each port In {HostPort, DevicePort, CloudPort}
            Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Next
    End Sub

    Public ReadOnly Property HostPort As Integer
        Get
            Return CInt(Settings("HostServerPort"))
        End Get
    End Property
    Public ReadOnly Property DevicePort As Integer
        Get
            Return CInt(Settings("WebServicePort"))
        End Get
    End Property
    Public ReadOnly Property CloudPort As Integer
        Get
            Return New Uri(CStr(Settings("CloudService"))).Port
        End Get
    End Property
    Private ReadOnly Property UID As String
        Get
            Return CStr(Settings("UID"))
        End Get
    End Property

    Public Sub Start()
        Listener.Start()
        Dim serve As New Threading.Thread(Sub()
                                              While Listener.IsListening
                                                  Try
                                                      Handle(Listener.GetContext())
                                                  Catch ex As Exception
                                                  End Try
                                              End While
                                          End Sub) With {.IsBackground = True}
        serve.Start()
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim body As String = New StreamReader(request.InputStream).ReadToEnd()
        Dim route As String = request.Url.AbsolutePath.TrimEnd("/"c)
        Dim reply As Object
        Select Case request.Url.Port
            Case HostPort
                reply = Host(route, request, body)
            Case DevicePort
                reply = Device(route, request, body)
            Case Else
                reply = Cloud(route, request, body)
        End Select
        Dim text As String = If(TypeOf reply Is String, reply, JsonConvert.SerializeObject(reply))
        If reply Is Nothing OrElse (TypeOf reply Is JObject AndAlso reply("Message") IsNot Nothing) Then
            context.Response.StatusCode = If(reply Is Nothing, 404, 400)
        End If
        Dim bytes = Encoding.UTF8.GetBytes(If(text, ""))
        context.Response.ContentType = "application/json"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function Host(route As String, request As HttpListenerRequest, body As String) As Object
        Select Case route
            Case "/api/v3/notify"
                Notifications.Add(request.QueryString("status"))
                Console.WriteLine("host notify: " & request.QueryString("status"))
                Return New JObject From {{"status", "ok"}}
            Case "/api/v3/log", "/api/v3/emit"
                Logs.Add(route.Substring(8) & ": " & body)
                Console.WriteLine("host " & route.Substring(8) & ": " & body)
                Return New JObject From {{"status", "ok"}}
            Case "/api/v3/config"
                Return Settings.ToString()
            Case "/api/v3/status"
                Return New JObject From {{"message", "notify"}, {"notifications", Notifications.Count}}
        End Select
        Return Nothing
    End Function

    Private Function Device(route As String, request As HttpListenerRequest, body As String) As Object
        Dim fileName As String = request.QueryString("fileName")
        Dim invoice As JObject = Invoices.FirstOrDefault(Function(z) CStr(z("filename")) = fileName)
        Select Case route
            Case "/api/v3/invoices"
                Return Sign(JObject.Parse(body))
            Case "/api/v3/db"
                Return Invoices
            Case "/api/v3/db/update", "/api/v3/auditpost"
                If invoice Is Nothing OrElse (route = "/api/v3/auditpost" AndAlso request.QueryString("uid") <> CStr(invoice("uid"))) Then
                    Return New JObject From {{"status", "not found"}}
                End If
                invoice("status") = If(route = "/api/v3/auditpost", 1, CInt(request.QueryString("status")))
                Console.WriteLine("device " & route & ": " & fileName & " status " & CStr(invoice("status")))
                Return New JObject From {{"status", "ok"}}
            Case "/api/v3/audit/get"
                If invoice Is Nothing Then Return Nothing
                Return File.ReadAllText(AuditFile(fileName))
            Case "/api/v3/proof", "/api/v3/proof/local"
                Dim proof As New JObject From {{"uid", UID}, {"local", route.EndsWith("local")},
                    {"audited", New JArray(Invoices.Where(Function(z) CInt(z("status")) = 1).Select(Function(z) z("filename")))}}
                Return New JObject From {{"payload", Convert.ToBase64String(Encoding.UTF8.GetBytes(proof.ToString()))}}
            Case "/api/v3/token"
                Return New JObject From {{"access_token", Convert.ToBase64String(Encoding.UTF8.GetBytes(UID & ":" & Invoices.Count))}}
            Case "/api/v3/local", "/api/v3/notify", "/api/v3/commands"
                Dim pending = CType(Settings("Commands")(route.Substring(8)), JArray)
                Dim commands As New JArray(pending.Select(Function(id) New JObject From {{"commandId", id}}))
                pending.Clear()
                Return commands
            Case "/api/v3/save"
                Return Results
            Case "/api/v3/status"
                Return New JObject From {{"status", "ok"}, {"invoices", Invoices.Count}}
        End Select
        If route.StartsWith("/api/v3/invoices/") Then
            Dim signed As JObject = Nothing
            Return If(Replies.TryGetValue(route.Substring(17), signed), signed, Nothing)
        End If
        If route.StartsWith("/api/v3/command/") Then
            Dim result As New JObject From {{"commandId", route.Substring(16)}, {"status", "done"}, {"at", Now}}
            Results.Add(result)
            Console.WriteLine("device ran command " & route.Substring(16))
            Return result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Signs an invoice request that has items: numbers it, keeps it in the db and writes its audit
    ''' file under WebServicePath/Audit. A request without items gets an error reply.
    ''' </summary>
    Private Function Sign(request As JObject) As JObject
        Dim items = TryCast(request("items"), JArray)
        If items Is Nothing OrElse items.Count = 0 Then
            Return New JObject From {{"Message", "Invoice " & CStr(request("requestId")) & " has no items"}}
        End If
        Dim number As Integer = Invoices.Count + 1
        Dim invoiceNumber As String = UID & "-" & UID & "-" & number
        Dim amount As Double = items.Sum(Function(z) CDbl(z("quantity")) * CDbl(z("unitPrice")))
        Dim reply As New JObject From {{"requestId", request("requestId")}, {"invoiceNumber", invoiceNumber}, {"mrc", "01-0001-" & UID},
            {"totalAmount", amount}, {"sdcDateTime", Now},
            {"verificationUrl", "http://127.0.0.1:" & DevicePort & "/verify/" & invoiceNumber}}
        Invoices.Add(New JObject From {{"id", number}, {"dateAndTime", Now}, {"filename", invoiceNumber}, {"status", 0}, {"uid", UID},
            {"requestId", request("requestId")}, {"invoiceType", If(request.Value(Of Integer?)("invoiceType"), 0)}, {"transactionType", If(request.Value(Of Integer?)("transactionType"), 0)},
            {"ordinalNumber", number}, {"amount", amount}})
        Replies(invoiceNumber) = reply
        Directory.CreateDirectory(Path.GetDirectoryName(AuditFile(invoiceNumber)))
        File.WriteAllText(AuditFile(invoiceNumber), New JObject From {{"request", request}, {"result", reply}}.ToString())
        Console.WriteLine("device signed " & invoiceNumber & " for " & CStr(request("requestId")))
        Return reply
    End Function

    Private Function AuditFile(invoiceNumber As String) As String
        Return Path.Combine(CStr(Settings("WebServicePath")), "Audit", invoiceNumber & ".json")
    End Function

    Private Function Cloud(route As String, request As HttpListenerRequest, body As String) As Object
        If route = "/api/v3/shorten" Then
            ShortLinks.Add(body)
            Console.WriteLine("cloud shortened " & body)
            Return CStr(Settings("CloudService")) & "/s/" & ShortLinks.Count
        End If
        If route.StartsWith("/api/file/") Then
            Dim received = JObject.Parse(body)
            received("clientCode") = route.Substring(10)
            received("SessionCode") = request.Cookies("SessionCode")?.Value
            Files.Add(received)
            Console.WriteLine("web api received " & received.ToString(Formatting.None))
            Return New JObject From {{"status", "ok"}}
        End If
        Return Nothing
    End Function
End Class
