' Fiscalizes invoices that arrive as JSON files in the Import folder for the configured UID, and
' writes each device reply to the matching Export folder. The nested data source loads the files
' into a queue. Work reloads that queue when the refresh interval has passed and no drain is in
' progress, then takes items one at a time, posts each through Fiscalize and exports the reply.
' IsRunning and the data source's list carry state from one Work call to the next.
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.IO

Public Class FiscalMiddleware
    Implements IServiceWorker(Of Dynamic.ExpandoObject)
    <JsonIgnore> Public Property DataSource As IServiceDataSource Implements IServiceWorker(Of Dynamic.ExpandoObject).DataSource
    <JsonIgnore> Public Property IsRunning As Boolean Implements IServiceWorker.IsRunning
    Public Property Enabled As Boolean Implements IServiceWorker.Enabled
    ''' <summary>
    ''' Posts the request as indented UTF-8 JSON to /api/v3/invoices on the base URI from
    ''' Common.GetSDCUri, blocking on each task. Any parsed reply is returned, including error
    ''' bodies, so Work can export them. Nothing is returned when the post, read or parse throws.
    ''' </summary>
    Private Function Fiscalize(request As Dynamic.ExpandoObject) As Dynamic.ExpandoObject
        Dim Client As New HttpClient
        Try
            Client.BaseAddress = New Uri(Common.GetSDCUri)
            Client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim returnData = Newtonsoft.Json.JsonConvert.SerializeObject(request, Formatting.Indented)
            Dim Content As Net.Http.StringContent = New StringContent(returnData, System.Text.Encoding.UTF8, "application/json")
            Dim postres As HttpResponseMessage = Client.PostAsync("/api/v3/invoices", Content).Result
            Dim sdcres = postres.Content.ReadAsStringAsync().Result
            If Not sdcres Is Nothing Then
                Dim RequestParsed As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(sdcres)
                If Not RequestParsed Is Nothing Then
                    ' A reply with an mrc key counts as fiscalized and is reported by its
                    ' invoiceNumber. Any other parsed body is reported by its Message.
                    If CType(RequestParsed, IDictionary(Of String, Object)).ContainsKey("mrc") = True Then
                        NetworkWorker.GetInstance.Notify("Successfully fiscalized imported invoice " & RequestParsed.invoiceNumber & ".")
                    Else
                        NetworkWorker.GetInstance.Notify("There was an error with imported invoice " & RequestParsed.Message & ".")
                    End If
                Else
                    NetworkWorker.GetInstance.Notify("Error while fiscalizing imported invoice.")
                End If
                Client.Dispose()
                Return RequestParsed
            End If
        Catch ex As Exception

        End Try
        Client.Dispose()
        Return Nothing
    End Function
    Sub Work() Implements IServiceWorker(Of Dynamic.ExpandoObject).Work

        ' A reload happens only when the last refresh is older than RefreshInterval and no drain
        ' is under way. Because the operator is And, both sides are always evaluated.
        If DataSource.PreviousRefresh < Now - DataSource.RefreshInterval And IsRunning = False Then
            DataSource.GetDataSource()
        End If
        If DataSource.DataSource.Count > 0 Then
            Try
                ' Set before draining, so a later Work call skips the reload while the queue still
                ' holds items.
                IsRunning = True
                ' GetNext removes the head of the list. It returns Nothing once the list is empty,
                ' which ends the loop.
                Dim Item As Object = DataSource.GetNext(Of Dynamic.ExpandoObject)()
                Do While Not Item Is Nothing
                    Dim fiscalized As Object = Fiscalize(Item)
                    ' When Fiscalize returned Nothing, the import file is neither deleted nor
                    ' exported, so it is read again on the next reload.
                    If Not fiscalized Is Nothing Then
                        If IO.Directory.Exists(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Export/" + AppConfiguration.GetInstance.UID + "/") = False Then
                            IO.Directory.CreateDirectory(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Export/" + AppConfiguration.GetInstance.UID + "/")
                        End If
                        Dim serialized = Newtonsoft.Json.JsonConvert.SerializeObject(fiscalized, Formatting.Indented)
                        Try
                            Try
                                ' GetFileName keeps only the last path segment of requestId, so
                                ' the delete targets a file directly inside the Import folder. A
                                ' failed delete is ignored.
                                IO.File.Delete(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Import/" + AppConfiguration.GetInstance.UID + "/" + IO.Path.GetFileName(Item.requestId) + ".json")
                            Catch ex As Exception

                            End Try
                            ' A successful reply is saved under its own invoiceNumber, which
                            ' carries the WelroVo- prefix added at load. Any other reply is saved
                            ' as, for example, abc_error.json for requestId abc.
                            If CType(fiscalized, IDictionary(Of String, Object)).ContainsKey("mrc") = True Then
                                IO.File.WriteAllText(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Export/" + AppConfiguration.GetInstance.UID + "/" + IO.Path.GetFileName(fiscalized.invoiceNumber) + ".json", serialized)
                            Else
                                IO.File.WriteAllText(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Export/" + AppConfiguration.GetInstance.UID + "/" + IO.Path.GetFileName(Item.requestId) + "_error" + ".json", serialized)
                            End If
                        Catch ex As Exception
                            ' The import file is already deleted, so the device's reply goes to the host's log.
                            NetworkWorker.GetInstance.Notify("Error while exporting imported invoice " & Item.requestId & ".")
                            NetworkWorker.GetInstance.Log("ERROR! " & ex.Message & vbNewLine & serialized)
                        End Try
                    End If

                    Item = DataSource.GetNext(Of Dynamic.ExpandoObject)()
                Loop
            Catch ex As Exception

            End Try
            ' If an exception ends the loop with items left, IsRunning stays set. The next Work
            ' call then skips the reload and resumes draining the remaining items.
            If DataSource.DataSource.Count = 0 Then
                IsRunning = False
            End If
        Else
            IsRunning = False
        End If

    End Sub

    Public Function Complete(Item As Dynamic.ExpandoObject) As Boolean Implements IServiceWorker(Of Dynamic.ExpandoObject).Complete
    End Function

    Public Function Complete() As Boolean Implements IServiceWorker(Of Dynamic.ExpandoObject).Complete
    End Function

    ''' <summary>
    ''' The timespan becomes the data source's file check interval.
    ''' </summary>
    Public Sub New(CleanupTimespan As TimeSpan)
        DataSource = New FiscalMiddlewareDataSource(CleanupTimespan)
    End Sub
    Public Class FiscalMiddlewareDataSource
        Implements IServiceDataSource(Of Dynamic.ExpandoObject)


        Public Property Worker As IServiceWorker(Of Dynamic.ExpandoObject) Implements IServiceDataSource(Of Dynamic.ExpandoObject).Worker
        Public Property From As DateTime Implements IServiceDataSource(Of Dynamic.ExpandoObject).From
        Public Property [To] As DateTime Implements IServiceDataSource(Of Dynamic.ExpandoObject).[To]

        Public Property RefreshInterval As TimeSpan Implements IServiceDataSource.RefreshInterval
        Public Property PreviousRefresh As Date Implements IServiceDataSource.PreviousRefresh
        Public Property DataSource As IList Implements IServiceDataSource.DataSource
        Private Property IServiceDataSource_Worker As IServiceWorker Implements IServiceDataSource.Worker
        Private Property CheckInterval As TimeSpan
        Public Sub New(FileCheckInterval As TimeSpan)
            CheckInterval = FileCheckInterval
            RefreshInterval = TimeSpan.FromSeconds(30)
        End Sub
        ''' <summary>
        ''' Creates the Export and Import folders for the current UID when they are missing. Any
        ''' error is swallowed here.
        ''' </summary>
        Public Sub CheckFolders()
            Try
                If IO.Directory.Exists(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Export/" + AppConfiguration.GetInstance.UID + "/") = False Then
                    IO.Directory.CreateDirectory(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Export/" + AppConfiguration.GetInstance.UID + "/")
                End If
                If IO.Directory.Exists(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Import/" + AppConfiguration.GetInstance.UID + "/") = False Then
                    IO.Directory.CreateDirectory(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Import/" + AppConfiguration.GetInstance.UID + "/")
                End If
            Catch ex As Exception

            End Try
        End Sub
        Public Function GetDataSource() As IList Implements IServiceDataSource.GetDataSource
            ' Replaces the list, so items still queued from an earlier load are dropped and
            ' rebuilt from the files.
            DataSource = New List(Of Dynamic.ExpandoObject)
            Dim maxItems = 50000
            Dim skipItems = 0
            CheckFolders()
            Dim files = IO.Directory.GetFiles(AppConfiguration.GetInstance.FiscalMiddleWarePath + "/Import/" + AppConfiguration.GetInstance.UID + "/", "*.json")
            ' Newest files come first by last write time, and at most 50000 are taken. With 60000
            ' files, the 10000 oldest wait until processed files have been deleted.
            Dim filesTook = files.OrderByDescending(Function(z)
                                                        Return New FileInfo(z).LastWriteTime
                                                    End Function).ToArray()
            Dim filesToTake = filesTook.Skip(skipItems).Take(maxItems).ToArray()
            For Each f In filesToTake
                ' A file that can't be read as an invoice (malformed, null or still being written)
                ' is skipped and stays in the folder for the next reload.
                Try
                    Dim fileInfo As New FileInfo(f)
                    Dim invoice As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(IO.File.ReadAllText(f))
                    ' Only a non-null invoiceNumber gets the prefix, for example 1042 becomes
                    ' "WelroVo-1042". Each reload rereads the file, so the prefix is added once per
                    ' load.
                    If Not invoice.invoiceNumber Is Nothing Then
                        invoice.invoiceNumber = "WelroVo-" & invoice.invoiceNumber
                    End If
                    DataSource.Add(invoice)
                Catch ex As Exception
                End Try
            Next
            Return DataSource
        End Function
        ''' <summary>
        ''' On an empty list the default of T is returned, which is Nothing for reference types.
        ''' </summary>
        Public Function GetNext(Of T)() As T Implements IServiceDataSource.GetNext
            ' Obj starts as the default of T and is returned unchanged when the list is empty.
            Dim Obj As T
            If Me.DataSource.Count > 0 Then
                Obj = CType(Me.DataSource(0), T)
                Me.DataSource.RemoveAt(0)
            End If
            Return Obj
        End Function

    End Class
End Class
