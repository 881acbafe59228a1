Imports System.Net.Http

''' <summary>
''' Has the cloud server shorten an invoice's verification URL, the link its QR code holds.
''' </summary>
Public Class QrCodeShortener
    Implements IServiceFinalizer(Of String)

    ''' <summary>
    ''' Returns the short link, or Nothing where the invoice or the cloud server can't be had.
    ''' </summary>
    Function Process(invoiceId As String) As String Implements IServiceFinalizer(Of String).Process
        Dim client As New HttpClient With {.BaseAddress = New Uri(Common.GetCloudUri())}
        Try
            Dim invoice As Object = New InvoiceBackupWorker().GetInvoice(invoiceId)
            Dim url As String = invoice.verificationUrl
            Return client.PostAsync("/api/v3/shorten", New StringContent(url)).Result.Content.ReadAsStringAsync().Result
        Catch ex As Exception
            Return Nothing
        Finally
            client.Dispose()
        End Try
    End Function

    Function Process() As String Implements IServiceFinalizer(Of String).Process
        Return Nothing
    End Function
End Class
