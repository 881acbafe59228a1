Imports Newtonsoft.Json
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.IO

''' <summary>
''' Pulls invoice records from a local HTTP service, queues the unaccounted ones and handles one
''' queued record per call. It either exports the record's audit JSON to a local folder and marks it
''' accounted, or asks the service to post the audit itself. AuditWorker.Work drives the cycle: when
''' the configured interval has passed and the queue is empty, it refills the queue through
''' AuditWorkerSource.GetDataSource, then hands the next record to PostNextAuditPackage. The worker
''' and its source share the queue list, and GetNext takes records from its front. IsRunning marks a
''' run in progress, which brings a proof request when the run starts and an "Audit complete" notice
''' when the queue drains.
''' </summary>
Public Class InvoiceDbItem
    Public Property id As Integer
    Public Property dateAndTime As Date
    Public Property filename As String
    ''' <summary>
    ''' Compared against InvoiceStatus.Accounted, both when the queue is filled and before a proof
    ''' request.
    ''' </summary>
    Public Property status As Integer
    Public Property uid As String
    Public Property requestId As String
    Public Property invoiceType As Integer
    Public Property transactionType As Integer
    Public Property ordinalNumber As Integer
    Public Property amount As Double
End Class
Class ServiceLibrary
    Public Property Services As New List(Of IServiceWorker)
End Class
''' <summary>
''' Implements IServiceWorker for InvoiceDbItem; finalizers in PostScripts run after each record
''' that is posted remotely.
''' </summary>
Public Class AuditWorker
    Implements IServiceWorker(Of InvoiceDbItem)

    ''' <summary>
    ''' Holds the date window and the queue. GetDataSource filters from From up to the current time,
    ''' so To is not read in this class.
    ''' </summary>
    Public Class AuditWorkerSource
        Implements IServiceDataSource(Of InvoiceDbItem)

        Public Property From As DateTime Implements IServiceDataSource(Of InvoiceDbItem).From
        Public Property [To] As DateTime Implements IServiceDataSource(Of InvoiceDbItem).[To]

        Public Sub New(from As Date, [to] As Date)
            Me.From = from
            Me.To = [to]
            ' Starting with an empty list lets Work call Count before the first fetch.
            Me.DataSource = New List(Of InvoiceDbItem)
        End Sub
        Friend Property Worker As IServiceWorker(Of InvoiceDbItem) Implements IServiceDataSource(Of InvoiceDbItem).Worker
        Public Property RefreshInterval As TimeSpan Implements IServiceDataSource.RefreshInterval
        Public Property PreviousRefresh As Date Implements IServiceDataSource.PreviousRefresh
        Public Property DataSource As IList Implements IServiceDataSource.DataSource

        Private Property IServiceDataSource_Worker As IServiceWorker Implements IServiceDataSource.Worker

        Public Function GetDataSource() As IList Implements IServiceDataSource.GetDataSource
            ' New matches are appended to the existing list rather than replacing it, because
            ' GetNewInvoices adds to DataSource.
            DataSource = GetNewInvoices(From, Now)
            Return DataSource
        End Function

        Public Function GetNext(Of T)() As T Implements IServiceDataSource(Of InvoiceDbItem).GetNext
            ' When the queue is empty, Nothing comes back and converts to Nothing for a
            ' reference-type T.
            Return CType(GetNextAuditPackage(), T)
        End Function
        ''' <summary>
        ''' Dequeues first-in, first-out. A removed record can be queued again by a later fetch if
        ''' its status is still not Accounted.
        ''' </summary>
        Public Function GetNextAuditPackage()
            If DataSource.Count > 0 Then
                Dim package As InvoiceDbItem = DataSource(0)
                DataSource.RemoveAt(0)
                Return package
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Blocks on the GET of /api/v3/db, deserializes the whole list and keeps records inside
        ''' the window whose status is not Accounted and whose id is not already queued. Any network
        ''' or JSON failure is swallowed, and the queue comes back unchanged.
        ''' </summary>
        Public Function GetNewInvoices(from As Date, [to] As Date)
            Dim client As New HttpClient With {.BaseAddress = New Uri(Common.GetSDCUri())}
            Try
                If DataSource Is Nothing Then DataSource = New List(Of InvoiceDbItem)
                client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
                ' Only this request carries the NoLog header; the other requests in this class do
                ' not.
                client.DefaultRequestHeaders.Add("NoLog", "True")
                Dim reply As String = client.GetStringAsync("/api/v3/db").Result
                If reply IsNot Nothing Then
                    Dim dbModel As List(Of InvoiceDbItem) = JsonConvert.DeserializeObject(Of List(Of InvoiceDbItem))(reply)
                    For Each it In dbModel
                        ' Both bounds are inclusive: with from at 10:00, a record stamped exactly
                        ' 10:00 is kept. The VB And operator evaluates all three conditions.
                        If it.dateAndTime >= from And it.dateAndTime <= [to] And it.status <> InvoiceStatus.Accounted Then
                            ' De-duplicates by id, so if id 42 is still queued from the previous
                            ' fetch it is not added twice.
                            If Not CType(DataSource, List(Of InvoiceDbItem)).Any(Function(z) z.id = it.id) Then
                                CType(DataSource, List(Of InvoiceDbItem)).Add(it)
                            End If
                        End If
                    Next
                    ' The count reported is the size of the whole queue, which includes records
                    ' left over from earlier fetches.
                    NetworkWorker.GetInstance.Notify("Received " & DataSource.Count & " new invoices..")
                End If
            Catch ex As Exception
            End Try
            ' Reached even after a failure, because the Try above catches everything.
            client.Dispose()
            Return DataSource
        End Function

    End Class

    ''' <summary>
    ''' Each finalizer runs in list order for every record completed through Complete.
    ''' </summary>
    <JsonIgnore> Public Property PostScripts As New List(Of IServiceFinalizer(Of String))
    <JsonIgnore> Public Property DataSource As IServiceDataSource Implements IServiceWorker(Of InvoiceDbItem).DataSource
    <JsonIgnore> Public Property IsRunning As Boolean Implements IServiceWorker.IsRunning
    <JsonIgnore> Public Property access_token As String = ""
    Public Property Enabled As Boolean Implements IServiceWorker.Enabled

    ''' <summary>
    ''' Passes the given id string to each finalizer, whereas the InvoiceDbItem overload passes the
    ''' record's filename.
    ''' </summary>
    Public Sub Complete(invoiceId As String)
        For Each it In PostScripts
            it.Process(invoiceId)
        Next
    End Sub

    ''' <summary>
    ''' The window is handed to the source. CreateWorkers in Common passes three days ago to now.
    ''' </summary>
    Public Sub New(from As Date, [to] As Date)
        DataSource = New AuditWorkerSource(from, [to])
        PostScripts.Add(New QrCodeShortener())
        PostScripts.Add(New InvoiceBackupWorker())
    End Sub

    ''' <summary>
    ''' Each call handles at most one queued record. A fetch happens only when AuditInterval is
    ''' positive, the interval has elapsed and the queue is empty, so any backlog is drained before
    ''' the next fetch. With a zero interval, already queued records are still processed.
    ''' </summary>
    Public Sub Work() Implements IServiceWorker(Of InvoiceDbItem).Work
        If AppConfiguration.GetInstance.AuditInterval > TimeSpan.Zero Then
            If DateTime.Compare(DataSource.PreviousRefresh, DateTime.MinValue) = 0 Then
                ' Back-dates the first refresh by 20 seconds. With a 30-second interval, no fetch
                ' happens on the first call because only 20 s have elapsed; the call 10 s later
                ' fetches. Any interval of 20 s or less fetches on the first call.
                DataSource.PreviousRefresh = Now.AddSeconds(-20)
            End If
            If Now - DataSource.PreviousRefresh >= AppConfiguration.GetInstance.AuditInterval Then
                If DataSource.DataSource.Count = 0 Then
                    DataSource.PreviousRefresh = Now
                    DataSource.GetDataSource()
                    NetworkWorker.GetInstance.GetNotifyCommands()
                End If
            End If
        End If
        If Me.DataSource.DataSource.Count > 0 Then
            ' Local or remote handling is chosen by the IsLocalAudit setting.
            PostNextAuditPackage(AppConfiguration.GetInstance.IsLocalAudit)
        End If

    End Sub

    Friend Function Complete(Item As InvoiceDbItem) As Boolean Implements IServiceWorker(Of InvoiceDbItem).Complete
        For Each it In PostScripts
            it.Process(Item.filename)
        Next
    End Function

    Public Function Complete() As Boolean Implements IServiceWorker(Of InvoiceDbItem).Complete
    End Function

    ''' <summary>
    ''' Returns -1 when the source JSON under WelroVoPath/Audit is missing, the local folder is
    ''' missing or local audit is off. It returns 1 after writing the copy, and 0 when the target
    ''' already exists, which is left untouched. PostNextAuditPackage treats 0 and 1 as success.
    ''' </summary>
    Function ExportAuditPackage(fileName As String, uid As String) As Integer
        Dim retVal As Integer = -1
        If File.Exists(AppConfiguration.GetInstance.WelroVoPath & "/Audit/" & FileName & ".json") Then
            Dim Content As String = File.ReadAllText(AppConfiguration.GetInstance.WelroVoPath & "/Audit/" & FileName & ".json")
            If uid Is Nothing Then
                uid = AppConfiguration.GetInstance.UID
                ' Without a uid, the configured UID is used unless the filename has a dash, in
                ' which case its first segment wins: "AB12-77" gives "AB12".
                If fileName.Contains("-") Then uid = fileName.Split("-")(0)
            End If
            Dim localPath As String = AppConfiguration.GetInstance.LocalAuditPath
            Dim uidPath As String = Path.GetDirectoryName(localPath)
            Dim uidFilePath As String = Path.Combine(localPath, uid, fileName & ".json")
            If Directory.Exists(localPath) And AppConfiguration.GetInstance.IsLocalAudit Then
                If Not Directory.Exists(Path.Combine(localPath, uid)) Then
                    Directory.CreateDirectory(Path.Combine(localPath, uid))
                End If
                If Not File.Exists(uidFilePath) Then
                    File.WriteAllText(uidFilePath, Content)
                    retVal = 1
                Else
                    retVal = 0
                End If
            End If
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Writes the data to LocalAuditPath/UID/UID.arp and replaces any existing file by deleting and
    ''' rewriting it. It returns 0 if that replacement throws and -1 when the folder is missing or
    ''' local audit is off. An exception from a first-time write reaches the caller, and both proof
    ''' methods catch it.
    ''' </summary>
    Function ExportArpFile(data As Byte()) As Integer
        Dim retVal As Integer = -1
        Dim dir As New DirectoryInfo(AppConfiguration.GetInstance.LocalAuditPath)
        If dir.Exists And AppConfiguration.GetInstance.IsLocalAudit Then
            If Not Directory.Exists(Path.Combine(AppConfiguration.GetInstance.LocalAuditPath, AppConfiguration.GetInstance.UID)) Then
                Directory.CreateDirectory(Path.Combine(AppConfiguration.GetInstance.LocalAuditPath, AppConfiguration.GetInstance.UID))
            End If
            Dim fn As String = Path.Combine(AppConfiguration.GetInstance.LocalAuditPath, AppConfiguration.GetInstance.UID, AppConfiguration.GetInstance.UID & ".arp")
            If Not File.Exists(fn) Then
                File.WriteAllBytes(fn, data)
                retVal = 1
            Else
                Try
                    File.Delete(fn)
                    File.WriteAllBytes(fn, data)
                    retVal = 1
                Catch ex As Exception
                    retVal = 0
                End Try
            End If
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Requests api/v3/proof and expects JSON with a base64 payload field, which is stored as the
    ''' ARP file when local audit is on. The late-bound payload access needs Option Strict Off. The
    ''' notice is sent whether or not the export worked.
    ''' </summary>
    Sub Proof()
        Dim client As New HttpClient With {.BaseAddress = New Uri(Common.GetSDCUri())}
        Try
            client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim reply As String = client.GetStringAsync("api/v3/proof").Result
            If Not String.IsNullOrEmpty(reply) AndAlso reply <> "" Then
                Dim retVal As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(reply)
                Try
                    If AppConfiguration.GetInstance.IsLocalAudit Then
                        ExportArpFile(Convert.FromBase64String(retVal.payload))
                    End If
                Catch ex As Exception
                End Try
                NetworkWorker.GetInstance.Notify("Proof of audit requested.")
            End If
        Catch ex As Exception

        End Try
        client.Dispose()

    End Sub
    ''' <summary>
    ''' Works like Proof but calls api/v3/proof/local and exports unconditionally, leaving the
    ''' IsLocalAudit check to ExportArpFile.
    ''' </summary>
    Sub LocalProof()
        Dim client As New HttpClient With {.BaseAddress = New Uri(Common.GetSDCUri())}
        Try
            client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim reply As String = client.GetStringAsync("api/v3/proof/local").Result
            If Not String.IsNullOrEmpty(reply) AndAlso reply <> "" Then
                Dim retVal As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(reply)
                Try
                    ExportArpFile(Convert.FromBase64String(retVal.payload))
                Catch ex As Exception
                End Try
                NetworkWorker.GetInstance.Notify("Local proof of audit requested.")
            End If
        Catch ex As Exception

        End Try
        client.Dispose()

    End Sub

    ''' <summary>
    ''' Handles one record per call. When no run is in progress and the queue holds an unaccounted
    ''' record, a proof is requested first. The queue is read here before GetNext removes the
    ''' current record, so that record counts in the check.
    ''' </summary>
    Public Sub PostNextAuditPackage(Optional localOnly As Boolean = False)
        Dim fileList As List(Of InvoiceDbItem) = DataSource.DataSource

        If Not IsRunning Then
            If fileList.Any(Function(z) z.status <> InvoiceStatus.Accounted) Then
                If AppConfiguration.GetInstance.IsLocalAudit Then
                    LocalProof()
                Else
                    Proof()
                End If
            End If
        End If

        Dim client As New HttpClient With {.BaseAddress = New Uri(Common.GetSDCUri())}
        Try
            client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim invoiceItem As InvoiceDbItem = DataSource.GetNext(Of InvoiceDbItem)()
            If invoiceItem IsNot Nothing Then
                If localOnly Then
                    IsRunning = True
                    ' On export result 0 or 1 the service is told to mark the file Accounted. On
                    ' -1 the record is dropped from the queue with its status unchanged, so a
                    ' later fetch can queue it again. This branch does not run the PostScripts.
                    If ExportAuditPackage(invoiceItem.filename, invoiceItem.uid) >= 0 Then
                        Dim reply As String = client.PostAsync("/api/v3/db/update?fileName=" & invoiceItem.filename & "&status=" & InvoiceStatus.Accounted, Nothing).Result.Content.ReadAsStringAsync().Result

                        If reply IsNot Nothing Then
                            Try
                                Dim retVal As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(reply)
                                ' Only a status other than "ok" is reported; success stays silent.
                                If retVal.status <> "ok" Then
                                    NetworkWorker.GetInstance.Notify("Audit " & invoiceItem.filename & " exported, but with status: " & retVal.status)
                                End If

                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Else
                    IsRunning = True
                    ' The service performs the audit post for this filename and uid. IsRunning is
                    ' set whatever the reply, and the finalizers then run with the filename.
                    Dim reply As String = client.PostAsync("/api/v3/auditpost?fileName=" & invoiceItem.filename & "&uid=" & invoiceItem.uid, Nothing).Result.Content.ReadAsStringAsync().Result
                    If reply IsNot Nothing Then
                        Dim reply_obj As Object = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(reply)
                        If reply_obj.status.ToString = "ok" Then

                            IsRunning = True
                        Else
                            IsRunning = True
                            NetworkWorker.GetInstance.Notify("Audit " & invoiceItem.filename & " uploaded, but with status: " & reply_obj.status)
                        End If
                    End If
                    Try
                        Complete(invoiceItem)
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' Reached only when the queue was already empty on entry. Work never calls in that
                ' state, so other callers reach this branch.
                If IsRunning Then
                    IsRunning = False
                    NetworkWorker.GetInstance.Notify("Audit complete")
                End If
            End If
            ' Ends the run as soon as the last record has been handled. With two records, the
            ' second call empties the queue, sends "Audit complete" and clears IsRunning.
            If DataSource.DataSource.Count = 0 And IsRunning Then
                IsRunning = False
                NetworkWorker.GetInstance.Notify("Audit complete")
            End If

        Catch ex As Exception
        End Try
        client.Dispose()
    End Sub

End Class
