' Backs up one invoice by fetching the invoice and its audit file from the device at
' Common.GetSDCUri and writing both into a single JSON file. Process runs the fetches and the
' write in that order. Each fetch returns Nothing on any failure rather than throwing. Backup
' catches its own errors, so no step stops the others.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

Public Class InvoiceBackupWorker
    Implements IServiceFinalizer(Of String)
    Function Process(invoiceId As String) As String Implements IServiceFinalizer(Of String).Process
        Dim invoice = GetInvoice(invoiceId)
        Dim audit = GetAuditFile(invoiceId)
        Backup(invoice, audit)
    End Function
    Public Function GetInvoice(invoiceId As String) As Dynamic.ExpandoObject
        Dim Client As New HttpClient
        Client.BaseAddress = New Uri(Common.GetSDCUri)
        Dim retval = Nothing

        Dim gotData As String
        Try
            Client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            ' GetStringAsync throws on a non-success status. The catch then leaves retval as
            ' Nothing.
            gotData = Client.GetStringAsync("/api/v3/invoices/" + invoiceId).Result

            If Not gotData Is Nothing Then
                Dim gotObj = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(gotData)
                If Not gotObj Is Nothing Then
                    retval = gotObj
                End If
            End If
        Catch ex As Exception
        End Try
        Client.Dispose()
        Return retval
    End Function
    Public Function GetAuditFile(invoiceId As String) As Dynamic.ExpandoObject
        Dim Client As New HttpClient
        ' A trailing slash is trimmed from the base URI, since the request path supplies its own
        ' leading slash.
        Client.BaseAddress = New Uri(Common.GetSDCUri.Trim("/"c))
        Dim retval = Nothing
        Dim gotData As String
        Try
            Client.DefaultRequestHeaders.UserAgent.Add(New ProductInfoHeaderValue("FoxHound", AppConfiguration.GetInstance.Version))
            Dim UID = AppConfiguration.GetInstance.UID
            ' Posts with no body. The file name and UID travel in the query string.
            Dim GotResponse = Client.PostAsync("/api/v3/audit/get" + "?fileName=" + invoiceId + "&uid=" + UID, Nothing).Result
            If Not GotResponse Is Nothing Then
                gotData = GotResponse.Content.ReadAsStringAsync().Result
                Dim gotObj = JsonConvert.DeserializeObject(Of Dynamic.ExpandoObject)(gotData)
                If Not gotObj Is Nothing Then
                    retval = gotObj
                End If
            End If
        Catch ex As Exception
        End Try
        Client.Dispose()
        Return retval
    End Function
    Public Sub Backup(invoice, audit)
        Try
            Dim wrapper As Object = New Dynamic.ExpandoObject()
            wrapper.invoice = invoice
            wrapper.audit = audit
            Try
                ' The file is named after the invoice's invoiceNumber, with no extension. When the
                ' invoice is Nothing, reading invoiceNumber throws and the catch skips the write.
                IO.File.WriteAllText("P:/LPFR/TEST_BACKUP/" & IO.Path.GetFileName(invoice.invoiceNumber), JsonConvert.SerializeObject(wrapper, Formatting.Indented))
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    Function Process() As String Implements IServiceFinalizer(Of String).Process
        Return Nothing
    End Function
End Class
