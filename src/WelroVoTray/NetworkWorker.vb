' Wraps the HTTP calls a tray process makes to two local endpoints: the host (GetHostUri) for
' notifications, logs, version, configuration and status, and the SDC endpoint (GetSDCUri) for
' commands, tokens and audit proofs. Every call builds its own HttpClient, blocks on .Result and
' disposes the client afterwards, so callers run synchronously. The three command fetchers append
' to the shared CommandsToExecute queue and set CommandsRunning. ExecuteNextCommand then runs one
' queued command per call and, once the queue is empty after a run, saves the results.
' GetConfiguration rewrites AppConfiguration, which every URI builder reads on each call, so later
' requests follow the new addresses.
Imports System.Configuration.Install
Imports System.Dynamic
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ServiceProcess
Imports Newtonsoft.Json

Public Class NetworkWorker
    ''' <summary>
    ''' Shared singleton returned by GetInstance; the methods reach each other through it, for
    ''' example GetInstance.Notify. Being a settable property, it can be replaced from outside.
    ''' </summary>
    Public Shared Property _instance As New NetworkWorker
    ''' <summary>
    ''' Declared without a type, so it is Object; GetTaxCoreUri returns it as a String.
    ''' </summary>
    Public Shared Property taxCoreUrl = "https://api.sandbox.suf.purs.gov.rs/"
    ''' <summary>
    ''' Shared and written only by GetToken; it keeps its previous value when the token request
    ''' fails or the reply has no access_token member.
    ''' </summary>
    Public Shared Property access_token As String = ""
    Public Shared Function GetInstance() As NetworkWorker
        Return _instance
    End Function
    Public Function GetCloudUri() As String
        Return AppConfiguration.GetInstance.CloudServer
    End Function
    Public Function GetHostUri() As String
        Dim finalString As String = ""
        Dim hostName = AppConfiguration.GetInstance.HostServerAddress & ":" & AppConfiguration.GetInstance.HostServerPort & "/"
        hostName = hostName.Replace("*", "localhost")
        If Not hostName.StartsWith("http://") Then
            finalString = "http://" & hostName
        Else
            finalString = hostName
        End If
        Return finalString
    End Function
    Public Function GetTaxCoreUri() As String
        Return taxCoreUrl
    End Function
    ''' <summary>
    ''' Same construction as GetHostUri, but from the SDC address and port. GetConfiguration sets
    ''' both addresses from the same ServerAddress but sets only the SDC port, so the two URIs can
    ''' differ by port.
    ''' </summary>
    Public Function GetSDCUri() As String
        Dim finalString As String = ""
        Dim hostName = AppConfiguration.GetInstance.WelroVoAddress & ":" & AppConfiguration.GetInstance.WelroVoPort & "/"
        hostName = hostName.Replace("*", "localhost")
        If Not hostName.StartsWith("http://") Then
            finalString = "http://" & hostName
        Else
            finalString = hostName
        End If
        Return finalString
    End Function
    ''' <summary>
    ''' Fire-and-forget status message to the host; the text is concatenated into the query string
    ''' as given. Almost every other method reports through this, so a failure here is silent by
    ''' design of the empty Catch.
    ''' </summary>
    Public Sub Notify(ByVal message As String)
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
        httpClient.BaseAddress = New Uri(GetHostUri())
        Try
            ' .Result blocks until the reply arrives; a network or HTTP error surfaces as an
            ' AggregateException, which the Catch swallows.
            Dim httpMessage = httpClient.GetStringAsync("/api/v3/notify?status=" & message).Result
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub
    ''' <summary>
    ''' Posts the message as a plain text body to the host log endpoint; errors are swallowed like
    ''' in Notify.
    ''' </summary>
    Public Sub Log(ByVal message As String)
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
        httpClient.BaseAddress = New Uri(GetHostUri())
        Try
            Dim httpMessage = httpClient.PostAsync("/api/v3/log", New StringContent(message)).Result
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub
    Public Sub EmitVersion(ByVal message As String)
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetHostUri())
        Try
            ' The timeout has to be set before the first request is sent. Unlike the other
            ' methods, this one sends no user-agent header and caps the wait at 5 seconds.
            httpClient.Timeout = TimeSpan.FromSeconds(5)
            Dim httpMessage = httpClient.PostAsync("/api/v3/emit", New StringContent(message)).Result
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub
    Public Sub GetConfiguration()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetHostUri())
        httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
        ' This request is outside the Try, so an unreachable host or a non-success status
        ' propagates to the caller instead of producing the error notification.
        Dim configString = httpClient.GetStringAsync("/api/v3/config").Result
        If configString IsNot Nothing Then
            Try
                ' An ExpandoObject allows late-bound access such as Obj.ServerAddress. Reading a
                ' member the JSON lacks throws, which is why the IDictionary view is used for
                ' ContainsKey checks first.
                Dim Obj As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(configString)
                If Obj IsNot Nothing Then
                    Dim dict = DirectCast(Obj, IDictionary(Of String, Object))
                    ' WebServicePath acts as the marker of a usable configuration; without it,
                    ' nothing is changed and no notification is sent.
                    If dict.ContainsKey("WebServicePath") Then
                        Dim Config = AppConfiguration.GetInstance()
                        ' ServerAddress, WebServicePort, UID and UserSettings are read
                        ' unconditionally. If any is missing, the binder or the null
                        ' userSettingsDict throws into the outer Catch, and UpdateConfig is never
                        ' reached.
                        Config.WelroVoAddress = Obj.ServerAddress
                        Config.WelroVoPort = Obj.WebServicePort
                        Config.WelroVoPath = Obj.WebServicePath
                        Config.HostServerAddress = Obj.ServerAddress
                        Config.UID = Obj.UID
                        ' CloudService is optional; a missing member leaves CloudServer unchanged
                        ' instead of aborting the import.
                        Try
                            Config.CloudServer = Obj.CloudService
                        Catch ex As Exception
                        End Try

                        Dim userSettingsDict = DirectCast(Obj.UserSettings, IDictionary(Of String, Object))
                        If userSettingsDict.ContainsKey("IsLocalAudit") Then
                            Config.IsLocalAudit = Obj.UserSettings.IsLocalAudit
                        End If
                        If userSettingsDict.ContainsKey("LocalAuditPath") Then
                            Config.LocalAuditPath = Obj.UserSettings.LocalAuditPath
                        End If
                        If dict.ContainsKey("AuditInterval") Then
                            ' TimeSpan.Parse expects a form like "00:05:00", which gives five
                            ' minutes; a malformed value throws into the outer Catch and cancels
                            ' the whole import.
                            Config.AuditInterval = TimeSpan.Parse(Obj.AuditInterval)
                        End If
                        If userSettingsDict.ContainsKey("ServiceTimerInterval") Then
                            Config.TimerInterval = TimeSpan.Parse(Obj.UserSettings.ServiceTimerInterval)
                        End If
                        If userSettingsDict.ContainsKey("RemoteCommandsEnabled") Then
                            Config.RemoteCommandsEnabled = Obj.UserSettings.RemoteCommandsEnabled
                        End If
                        If userSettingsDict.ContainsKey("RemoteCommandsCheckInterval") Then
                            Config.RemoteCommandsCheckInterval = TimeSpan.Parse(Obj.UserSettings.RemoteCommandsCheckInterval)
                        End If
                        If userSettingsDict.ContainsKey("LogCleanerEnabled") Then
                            Config.LogCleanerEnabled = Obj.UserSettings.LogCleanerEnabled
                        End If
                        If userSettingsDict.ContainsKey("FiscalMiddlewareEnabled") Then
                            Config.FiscalMiddlewareEnabled = Obj.UserSettings.FiscalMiddlewareEnabled
                        End If
                        If dict.ContainsKey("Debugging") Then
                            Config.Debugging = Obj.Debugging
                        End If
                        ' The configuration is stored first and then reinitialized. The following
                        ' Notify rebuilds the host URI from AppConfiguration, so it uses whatever
                        ' state these two calls leave.
                        AppConfiguration.UpdateConfig(Config)
                        AppConfiguration.Initialize()
                        GetInstance.Notify("Received new configuration!")
                    End If
                End If
            Catch ex As Exception
                GetInstance.Notify("Error while importing configuration!")
            End Try

        End If
        httpClient.Dispose()
    End Sub
    Public Sub CheckWebService()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetHostUri())
        httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
        ' Outside the Try, so a failing host throws to the caller. A reply that parses but has no
        ' message member is ignored by the inner Catch.
        Dim statusString = httpClient.GetStringAsync("/api/v3/status").Result

        If statusString IsNot Nothing Then
            Try
                Dim Obj As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(statusString)
                If Obj IsNot Nothing AndAlso Obj.message = "notify" Then
                    GetInstance.Notify("WelroVo Host is accessible from windows service...")
                End If
            Catch ex As Exception
            End Try
        End If
        httpClient.Dispose()
    End Sub
    ''' <summary>
    ''' Runs one step of the command queue per call against the SDC endpoint. A non-empty queue
    ''' dispatches the next command by id; an empty queue after a run triggers a single save of the
    ''' results.
    ''' </summary>
    Public Sub ExecuteNextCommand()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim nextCommand As Command = GetNextCommand()
            If nextCommand IsNot Nothing Then
                Dim result = httpClient.GetStringAsync("/api/v3/command/" & nextCommand.commandId.ToString).Result
                If (result IsNot Nothing) Then
                    ' Keeps the run flag raised, so the first call that finds the queue empty
                    ' knows a run has just finished.
                    CommandsRunning = True
                End If
            Else
                If CommandsRunning = True Then
                    ' The flag is cleared before the save request, so the save runs once per run
                    ' even if the save request or the file write fails.
                    CommandsRunning = False
                    Dim storageResponse = httpClient.GetStringAsync("/api/v3/save").Result
                    If storageResponse IsNot Nothing Then
                        Dim isExternalStoragePresent = False
                        Dim dirInfo As DirectoryInfo
                        ' The audit folder counts as present only if LocalAuditPath is non-empty
                        ' and the directory exists at this moment.
                        If Not String.IsNullOrEmpty(AppConfiguration.GetInstance().LocalAuditPath) Then
                            dirInfo = New DirectoryInfo(AppConfiguration.GetInstance().LocalAuditPath)
                            If dirInfo.Exists Then
                                isExternalStoragePresent = True
                            End If
                        End If
                        ' With IsLocalAudit on but the folder missing, the Throw below turns into
                        ' the error notification and a log entry. With both off, the save is
                        ' reported without writing a file.
                        If AppConfiguration.GetInstance().IsLocalAudit = True Or isExternalStoragePresent = True Then
                            Try
                                If isExternalStoragePresent Then
                                    ' The file is named after the UID and overwritten each run;
                                    ' for example, LocalAuditPath "E:\audit" and UID "ABC" give
                                    ' "E:\audit\ABC.results".
                                    File.WriteAllText(Path.Combine(AppConfiguration.GetInstance().LocalAuditPath, AppConfiguration.GetInstance().UID & ".results"), storageResponse)
                                Else
                                    Throw New DirectoryNotFoundException("The audit folder " & AppConfiguration.GetInstance().LocalAuditPath & " does not exist.")
                                End If
                                GetInstance().Notify("Command results saved to USB..." & vbNewLine & "Path: @" & Path.Combine(AppConfiguration.GetInstance().LocalAuditPath, AppConfiguration.GetInstance().UID & ".results"))
                                GetInstance().Log("Commands saved to Path: @" & Path.Combine(AppConfiguration.GetInstance().LocalAuditPath, AppConfiguration.GetInstance().UID & ".results"))
                            Catch ex As Exception
                                GetInstance().Notify("Error while saving results to USB...")
                                GetInstance.Log("ERROR! " & ex.Message)
                            End Try
                        Else
                            GetInstance().Notify("Command results saved...")
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub
    Public Sub GetToken()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            ' GetSDCUri always ends in "/", so this path is resolved relative to it.
            Dim result = httpClient.GetStringAsync("api/v3/token").Result
            If Not String.IsNullOrEmpty(result) Then
                Dim Obj As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(result)
                Try
                    ' A reply without an access_token member is caught here, leaving the shared
                    ' token as it was.
                    NetworkWorker.access_token = Obj.access_token
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub
    ''' <summary>
    ''' Returns 1 when the proof bytes are written to LocalAuditPath\UID\UID.arp, 0 when replacing
    ''' an existing file fails, and -1 when the folder is missing or local audit is off. For
    ''' example, "E:\audit" and UID "ABC" give "E:\audit\ABC\ABC.arp".
    ''' </summary>
    Public Function ExportArpFile(ByVal data As Byte()) As Integer
        Dim finalResult = -1

        Dim dataPath As String = AppConfiguration.GetInstance().LocalAuditPath

        ' An empty LocalAuditPath makes the DirectoryInfo constructor throw, and that exception
        ' goes to the caller.
        Dim dirinfo As New System.IO.DirectoryInfo(dataPath)
        If dirinfo.Exists And AppConfiguration.GetInstance().IsLocalAudit = True Then
            Dim targetPath As String = System.IO.Path.Combine(dataPath, AppConfiguration.GetInstance().UID, AppConfiguration.GetInstance().UID & ".arp")
            If Not System.IO.Directory.Exists(System.IO.Path.Combine(dataPath, AppConfiguration.GetInstance().UID)) Then
                ' Creates the per-UID subfolder on demand; ExportArpFileFromSdc relies on it
                ' already existing.
                System.IO.Directory.CreateDirectory(System.IO.Path.Combine(dataPath, AppConfiguration.GetInstance().UID))
            End If
            If Not System.IO.File.Exists(targetPath) Then
                ' A first-time write failure is not caught here and propagates, unlike the replace
                ' path below, which maps failure to 0.
                System.IO.File.WriteAllBytes(targetPath, data)
                finalResult = 1
            Else
                Try
                    ' Deleting before writing means a failed write after a successful delete
                    ' leaves no file, and the result is 0.
                    System.IO.File.Delete(targetPath)
                    System.IO.File.WriteAllBytes(targetPath, data)
                    finalResult = 1
                Catch ex As Exception
                    finalResult = 0
                End Try
            End If
        End If
        Return finalResult
    End Function
    ''' <summary>
    ''' Copies WelroVoPath\Audit\fileName into LocalAuditPath\UID. It never overwrites: an existing
    ''' target returns 0. A missing source or audit directory, or local audit being off, returns -1.
    ''' </summary>
    Public Function ExportArpFileFromSdc(ByVal fileName As String) As Integer
        Dim finalResult = -1
        ' The source path is plain concatenation: WelroVoPath "C:\sdc" and fileName "x.arp" give
        ' "C:\sdc\Audit\x.arp".
        If System.IO.File.Exists(AppConfiguration.GetInstance().WelroVoPath & "\Audit\" & fileName) Then
            Dim data = System.IO.File.ReadAllBytes(AppConfiguration.GetInstance().WelroVoPath & "\Audit\" & fileName)
            Dim dataPath As String = AppConfiguration.GetInstance().LocalAuditPath

            Dim dirinfo As New System.IO.DirectoryInfo(dataPath)
            If dirinfo.Exists And AppConfiguration.GetInstance().IsLocalAudit = True Then
                ' The UID subfolder is not created here. It must already exist, for example from
                ' ExportArpFile, or WriteAllBytes throws to the caller.
                Dim targetPath As String = System.IO.Path.Combine(dataPath, AppConfiguration.GetInstance().UID, fileName)
                If Not System.IO.File.Exists(targetPath) Then
                    System.IO.File.WriteAllBytes(targetPath, data)
                    finalResult = 1
                Else
                    finalResult = 0
                End If
            End If
        End If
        Return finalResult
    End Function
    ''' <summary>
    ''' Fetches a proof whose payload is Base64 and, when local audit is on, exports the decoded
    ''' bytes as the .arp file. The export result code is not checked, and the notification is sent
    ''' whether or not the export succeeded.
    ''' </summary>
    Public Sub Proof()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim result = httpClient.GetStringAsync("api/v3/proof").Result
            If Not String.IsNullOrEmpty(result) AndAlso result <> "" Then
                Dim Obj As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(result)
                Try
                    If AppConfiguration.GetInstance.IsLocalAudit = True Then
                        ExportArpFile(Convert.FromBase64String(Obj.payload))
                    End If
                Catch ex As Exception

                End Try
                GetInstance().Notify("Proof of audit requested.")
            End If
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub
    ''' <summary>
    ''' Same flow as Proof but without the IsLocalAudit check here; ExportArpFile still returns -1
    ''' without writing when local audit is off.
    ''' </summary>
    Public Sub LocalProof()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim result = httpClient.GetStringAsync("api/v3/proof/local").Result
            If Not String.IsNullOrEmpty(result) AndAlso result <> "" Then
                Dim Obj As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(result)
                Try
                    ExportArpFile(Convert.FromBase64String(Obj.payload))
                Catch ex As Exception

                End Try
                GetInstance().Notify("Local proof of audit requested.")
            End If
        Catch ex As Exception
        End Try
        httpClient.Dispose()
    End Sub

    Public Sub GetLocalCommands()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim result = httpClient.GetStringAsync("/api/v3/local").Result
            If result IsNot Nothing Then
                ' A JSON "null" reply yields Nothing, and AddRange then throws; the silent Catch
                ' leaves the queue and flag unchanged.
                Dim commands = JsonConvert.DeserializeObject(Of List(Of Command))(result)
                CommandsToExecute.AddRange(commands)
                ' The flag and the reported count reflect the whole queue after appending, not
                ' just the commands in this reply.
                If CommandsToExecute.Count = 0 Then
                    CommandsRunning = False
                Else
                    CommandsRunning = True
                End If
                GetInstance.Notify("Got new commands. Received " & CommandsToExecute.Count & " new commands")
            End If
        Catch ex As Exception

        End Try
        httpClient.Dispose()
    End Sub
    Public Sub GetNotifyCommands()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim result = httpClient.GetStringAsync("/api/v3/notify").Result
            If result IsNot Nothing Then
                ' Same queue handling as GetLocalCommands, fed from the notify command endpoint.
                Dim commands = JsonConvert.DeserializeObject(Of List(Of Command))(result)
                CommandsToExecute.AddRange(commands)
                If CommandsToExecute.Count = 0 Then
                    CommandsRunning = False
                Else
                    CommandsRunning = True
                End If
                GetInstance.Notify("Got new notify commands. Received " & CommandsToExecute.Count & " new commands")
            End If
        Catch ex As Exception

        End Try
        httpClient.Dispose()
    End Sub

    Public Sub GetInitCommands()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        Try
            httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
            Dim result = httpClient.GetStringAsync("/api/v3/commands").Result
            If result IsNot Nothing Then
                ' Same queue handling as GetLocalCommands, fed from the initial command list
                ' endpoint.
                Dim commands = JsonConvert.DeserializeObject(Of List(Of Command))(result)
                CommandsToExecute.AddRange(commands)
                If CommandsToExecute.Count = 0 Then
                    CommandsRunning = False
                Else
                    CommandsRunning = True
                End If
                GetInstance.Notify("Got new init commands. Received " & CommandsToExecute.Count & " new commands")
            End If
        Catch ex As Exception

        End Try
        httpClient.Dispose()
    End Sub
    Public Sub CheckMainServer()
        Dim httpClient As HttpClient = New HttpClient()
        httpClient.BaseAddress = New Uri(GetSDCUri())
        httpClient.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance().Version))
        ' The request is outside the Try, so an unreachable SDC endpoint or an error status
        ' reaches the caller as an exception. A reply that parses is otherwise ignored.
        Dim statusString = httpClient.GetStringAsync("/api/v3/status").Result

        If statusString IsNot Nothing Then
            Try
                Dim Obj As Object = JsonConvert.DeserializeObject(Of ExpandoObject)(statusString)

            Catch ex As Exception
            End Try
        End If
        httpClient.Dispose()
    End Sub

End Class
