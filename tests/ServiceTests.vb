Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports WelroVoTray

<Collection("servers")>
Public Class ServiceTests
    Private ReadOnly Servers As Servers
    ''' <summary>
    ''' A fresh folder per test instance keeps import and export files from one test out of
    ''' another's directory listings; Audit, by contrast, is shared.
    ''' </summary>
    Private ReadOnly Middleware As String = Path.Combine(Servers.Folder, "middleware-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Audit As String = Path.Combine(Servers.Folder, "audit")
    Private ReadOnly ConfigFile As String = AppDomain.CurrentDomain.BaseDirectory & "/appconfig.json"

    Public Sub New(servers As Servers)
        Me.Servers = servers
        File.WriteAllText(ConfigFile, New JObject From {{"UID", "TEST0001"}, {"HostServerAddress", "http://127.0.0.1"}, {"HostServerPort", "19827"},
            {"WelroVoAddress", "http://127.0.0.1"}, {"WelroVoPort", "17788"}, {"CloudServer", "http://127.0.0.1:19830"}, {"AuditInterval", "00:00:01"},
            {"WelroVoPath", Path.Combine(Servers.Folder, "welrovo")}, {"FiscalMiddleWarePath", Middleware}, {"LocalAuditPath", Audit}}.ToString())
        AppConfiguration.Initialize()
        ' Workers, CommandsToExecute and CommandsRunning are shared state, reset so that earlier
        ' tests' workers and queued commands do not carry over.
        Workers.Clear()
        CommandsToExecute.Clear()
        CommandsRunning = False
    End Sub

    ''' <summary>
    ''' The subclass exposes OnStart and OnStop so that a test can run the start sequence directly,
    ''' with no arguments.
    ''' </summary>
    Private Class StartedService
        Inherits Service1
        Public Sub StartAndStop()
            OnStart(Nothing)
            OnStop()
        End Sub
    End Class

    Private Function Sign(requestId As String) As String
        Using client As New HttpClient
            Dim reply = client.PostAsync("http://127.0.0.1:17788/api/v3/invoices", New StringContent("{""requestId"": """ & requestId & """, ""items"": [{""quantity"": 1, ""unitPrice"": 2}]}")).Result
            Return CStr(JObject.Parse(reply.Content.ReadAsStringAsync().Result)("invoiceNumber"))
        End Using
    End Function

    ''' <summary>
    ''' Runs a new audit worker over the last minute's invoices until every one has been taken.
    ''' </summary>
    Private Sub AuditAll()
        Dim worker As New AuditWorker(Now.AddMinutes(-1), Now)
        ' Invoices.Count also includes invoices that are already accounted, so it is at least the
        ' number pending. One more pass is added, as in
        ' NewInvoicesArePostedOnePerPassThenFinalized, where pending invoices take pending plus
        ' one calls of Work.
        For i = 1 To Servers.Standins.Invoices.Count + 1
            worker.Work()
        Next
    End Sub

    Private Function Status(invoiceNumber As String) As Integer
        Return CInt(Servers.Standins.Invoices.First(Function(z) CStr(z("filename")) = invoiceNumber)("status"))
    End Function

    <Fact>
    Public Sub StartAppliesTheHostSettingsAndMakesTheStartCalls()
        Dim notified = Servers.Standins.Notifications.Count
        Call New StartedService().StartAndStop()
        Dim saved = JObject.Parse(File.ReadAllText(ConfigFile))
        ' After start, the saved file holds the host's interval of four seconds in place of one,
        ' Debugging set to True, and the audit folder, while this test's middleware folder is
        ' kept.
        Assert.Equal({"00:00:04", "True", Path.Combine(Servers.Folder, "audit"), Middleware}, {"AuditInterval", "Debugging", "LocalAuditPath", "FiscalMiddleWarePath"}.Select(Function(z) CStr(saved(z))))
        Assert.Contains("emit: 1.0.0.1", Servers.Standins.Logs)
        Assert.Equal({"Received new configuration!", "WelroVo Host is accessible from windows service...", "Got new init commands. Received 1 new commands"}, Servers.Standins.Notifications.Skip(notified))
        Assert.Equal("init-1", CommandsToExecute.Single().commandId)
        Assert.NotEmpty(NetworkWorker.access_token)
        Assert.Equal({GetType(RemoteCommandsWorker), GetType(AuditWorker), GetType(FiscalMiddleware)}, Workers.Select(Function(z) z.GetType()))
    End Sub

    <Fact>
    Public Sub AHostReplyWithoutWebServicePathOrABlankSettingsFileChangesNothing()
        Dim servicePath = Servers.Standins.Settings("WebServicePath")
        Servers.Standins.Settings.Remove("WebServicePath")
        NetworkWorker.GetInstance.GetConfiguration()
        Servers.Standins.Settings("WebServicePath") = servicePath
        Assert.Equal(TimeSpan.FromSeconds(1), AppConfiguration.GetInstance.AuditInterval)
        Assert.Equal("00:00:01", CStr(JObject.Parse(File.ReadAllText(ConfigFile))("AuditInterval")))
        ' A whitespace-only settings file must leave the previously loaded values in place when
        ' Initialize runs again.
        File.WriteAllText(ConfigFile, " ")
        AppConfiguration.Initialize()
        Assert.Equal(TimeSpan.FromSeconds(1), AppConfiguration.GetInstance.AuditInterval)
    End Sub

    <Fact>
    Public Sub ImportedRequestsAreSignedAndExported()
        Dim import = Path.Combine(Middleware, "Import", "TEST0001")
        Directory.CreateDirectory(import)
        ' There are three cases: a complete request that gets signed, a request with a null number
        ' and no items that is exported as an error file, and truncated JSON standing for a file
        ' still being written, which must stay in Import.
        File.WriteAllText(Path.Combine(import, "req-1.json"), "{""requestId"": ""req-1"", ""invoiceNumber"": ""1042"", ""items"": [{""quantity"": 2, ""unitPrice"": 1.5}]}")
        File.WriteAllText(Path.Combine(import, "req-2.json"), "{""requestId"": ""req-2"", ""invoiceNumber"": null, ""items"": []}")
        File.WriteAllText(Path.Combine(import, "being-written.json"), "{""requestId"": ""req-")
        Call New FiscalMiddleware(TimeSpan.FromSeconds(2)).Work()
        Dim signed = CStr(Servers.Standins.Invoices.Last()("filename"))
        Dim export = Path.Combine(Middleware, "Export", "TEST0001")
        ' Ordinal ordering makes the comparison independent of culture and of the order in which
        ' files are listed.
        Assert.Equal({signed & ".json", "req-2_error.json"}, Directory.GetFiles(export).Select(Function(z) Path.GetFileName(z)).OrderBy(Function(z) z, StringComparer.Ordinal))
        Assert.Equal({Path.Combine(import, "being-written.json")}, Directory.GetFiles(import))
        Assert.Equal("01-0001-TEST0001", CStr(JObject.Parse(File.ReadAllText(Path.Combine(export, signed & ".json")))("mrc")))
        Dim auditFile = JObject.Parse(File.ReadAllText(Path.Combine(Servers.Folder, "welrovo", "Audit", signed & ".json")))
        ' The request copied to the audit folder carries the number with a prefix, so "1042" is
        ' stored as "WelroVo-1042".
        Assert.Equal("WelroVo-1042", CStr(auditFile("request")("invoiceNumber")))
    End Sub

    <Fact>
    Public Sub ARequestStaysInPlaceWhileTheDeviceCannotBeReachedAndAFailedExportIsReported()
        AppConfiguration.GetInstance.WelroVoPort = "17789"
        Dim import = Path.Combine(Middleware, "Import", "TEST0001", "req-3.json")
        Directory.CreateDirectory(Path.GetDirectoryName(import))
        File.WriteAllText(import, "{""requestId"": ""req-3"", ""invoiceNumber"": ""7"", ""items"": [{""quantity"": 1, ""unitPrice"": 1}]}")
        Call New FiscalMiddleware(TimeSpan.FromSeconds(2)).Work()
        Assert.True(File.Exists(import))
        Assert.Empty(Directory.GetFiles(Path.Combine(Middleware, "Export", "TEST0001")))
        AppConfiguration.GetInstance.WelroVoPort = "17788"
        Dim number = "TEST0001-TEST0001-" & (Servers.Standins.Invoices.Count + 1)
        Directory.CreateDirectory(Path.Combine(Middleware, "Export", "TEST0001", number & ".json"))
        Dim notified = Servers.Standins.Notifications.Count
        Call New FiscalMiddleware(TimeSpan.FromSeconds(2)).Work()
        Assert.Contains("Error while exporting imported invoice req-3.", Servers.Standins.Notifications.Skip(notified))
        Assert.Contains(Servers.Standins.Logs, Function(z) z.StartsWith("log: ERROR! ") AndAlso z.Contains("""invoiceNumber"": """ & number & """"))
    End Sub

    <Fact>
    Public Sub NewInvoicesArePostedOnePerPassThenFinalized()
        Dim numbers = {Sign("audit-1"), Sign("audit-2")}
        Directory.CreateDirectory("P:/LPFR/TEST_BACKUP")
        ' Pending counts every status 0 invoice, including those left by earlier tests, not just
        ' the two signed here.
        Dim pending = Servers.Standins.Invoices.Where(Function(z) CInt(z("status")) = 0).Count
        Dim worker As New AuditWorker(Now.AddMinutes(-1), Now)
        worker.Work()
        ' A single pass takes exactly one pending invoice.
        Assert.Equal(pending - 1, Servers.Standins.Invoices.Where(Function(z) CInt(z("status")) = 0).Count)
        Dim notified = Servers.Standins.Notifications.Count
        ' The remaining pending minus one invoices each take a pass, and one extra pass finishes
        ' the run and sends the completion notification.
        For i = 1 To pending
            worker.Work()
        Next
        Assert.Equal({1, 1}, numbers.Select(AddressOf Status))
        Assert.Contains("Audit complete", Servers.Standins.Notifications.Skip(notified))
        For Each number In numbers
            Assert.Contains("http://127.0.0.1:17788/verify/" & number, Servers.Standins.ShortLinks)
            ' A backup named after each number holds both the invoice and the audit result for it.
            Dim backup = JObject.Parse(File.ReadAllText("P:/LPFR/TEST_BACKUP/" & number))
            Assert.Equal(number, CStr(backup("invoice")("invoiceNumber")))
            Assert.Equal(number, CStr(backup("audit")("result")("invoiceNumber")))
        Next
    End Sub

    <Fact>
    Public Sub LocalAuditExportsThePackagesAndTheProof()
        AppConfiguration.GetInstance.IsLocalAudit = True
        Directory.CreateDirectory(Audit)
        Dim number = Sign("local-audit-1")
        AuditAll()
        Assert.Equal(1, Status(number))
        Assert.True(File.Exists(Path.Combine(Audit, "TEST0001", number & ".json")))
        ' The proof file is read as raw bytes and decoded as UTF-8 before searching for the local
        ' flag.
        Assert.Contains("""local"": true", Text.Encoding.UTF8.GetString(File.ReadAllBytes(Path.Combine(Audit, "TEST0001", "TEST0001.arp"))))
    End Sub

    <Fact>
    Public Sub LocalAuditFilesAPackageUnderItsOwnUidAndAccountsOneAlreadyThere()
        Dim usb = Path.Combine(Servers.Folder, "usb-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(usb)
        AppConfiguration.GetInstance.LocalAuditPath = usb
        AppConfiguration.GetInstance.IsLocalAudit = True
        ' The configured UID is changed, yet the package is expected under TEST0001, so the folder
        ' name is not taken from the configured UID.
        AppConfiguration.GetInstance.UID = "TEST0002"
        For Each alreadyThere In {False, True}
            Dim number = Sign("own-uid")
            ' On the second pass a placeholder with the same name already exists. The invoice must
            ' still reach status 1 and leave a file there.
            If alreadyThere Then File.WriteAllText(Path.Combine(usb, "TEST0001", number & ".json"), "{}")
            AuditAll()
            Assert.Equal(1, Status(number))
            Assert.True(File.Exists(Path.Combine(usb, "TEST0001", number & ".json")))
        Next
    End Sub

    <Fact>
    Public Sub OnlyUnaccountedInvoicesInsideTheWindowAreTaken()
        Dim number = Sign("window-1")
        ' A window that lies entirely in the future yields nothing.
        Assert.Empty(New AuditWorker.AuditWorkerSource(Now.AddMinutes(1), Now.AddMinutes(2)).GetDataSource())
        ' The lambda queries again on each call, so the second check sees the status change.
        Dim taken = Function() New AuditWorker.AuditWorkerSource(Now.AddMinutes(-1), Now).GetDataSource().Cast(Of InvoiceDbItem).Select(Function(z) z.filename)
        Assert.Contains(number, taken())
        Using client As New HttpClient
            client.PostAsync("http://127.0.0.1:17788/api/v3/db/update?fileName=" & number & "&status=" & InvoiceStatus.Accounted, Nothing).Wait()
        End Using
        Assert.DoesNotContain(number, taken())
    End Sub

    <Fact>
    Public Sub CommandsRunOnePerPassWhileEnabledAndTheirResultsAreSaved()
        Directory.CreateDirectory(Audit)
        Dim ran = Servers.Standins.Results.Count
        Dim worker As New RemoteCommandsWorker
        ' While disabled, a pass fetches no commands.
        AppConfiguration.GetInstance.RemoteCommandsEnabled = False
        worker.Work()
        Assert.Empty(CommandsToExecute)
        AppConfiguration.GetInstance.RemoteCommandsEnabled = True
        ' An enabled pass fetches the commands, runs one and records its result, leaving local-2
        ' queued for the next pass.
        worker.Work()
        Assert.Equal(ran + 1, Servers.Standins.Results.Count)
        Assert.Equal("local-2", CommandsToExecute.Single().commandId)
        worker.Work()
        Dim results = JArray.Parse(File.ReadAllText(Path.Combine(Audit, "TEST0001.results")))
        Assert.Equal({"local-1", "local-2"}, results.Skip(ran).Select(Function(z) CStr(z("commandId"))))
    End Sub

    <Fact>
    Public Sub ResultsAreWrittenOnlyWhereTheAuditFolderExists()
        AppConfiguration.GetInstance.LocalAuditPath = Path.Combine(Servers.Folder, "no-usb")
        CommandsToExecute.Add(New Command With {.commandId = "usb-1"})
        Dim notified = Servers.Standins.Notifications.Count
        NetworkWorker.GetInstance.ExecuteNextCommand()
        ' The second call finds the queue empty and adds no notification.
        NetworkWorker.GetInstance.ExecuteNextCommand()
        Assert.Equal({"Command results saved..."}, Servers.Standins.Notifications.Skip(notified))
        ' With local audit on, saving to a folder that does not exist is reported as an error, and
        ' the folder is not created.
        AppConfiguration.GetInstance.IsLocalAudit = True
        CommandsToExecute.Add(New Command With {.commandId = "usb-2"})
        NetworkWorker.GetInstance.ExecuteNextCommand()
        NetworkWorker.GetInstance.ExecuteNextCommand()
        Assert.Equal({"Command results saved...", "Error while saving results to USB..."}, Servers.Standins.Notifications.Skip(notified))
        Assert.False(Directory.Exists(AppConfiguration.GetInstance.LocalAuditPath))
    End Sub
End Class
