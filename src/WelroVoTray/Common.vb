Module Common
    Friend Property PendingInvoices As New List(Of InvoiceDbItem)
    Friend Property CommandsToExecute As New List(Of Command)
    Friend Property ServiceCommandsToExecute As New List(Of WelroVoCommand)
    Friend Property CommandsRunning As Boolean = False
    Friend Property ServiceCommandsRunning As Boolean = False
    Friend Property AuditRunning As Boolean = False

    Friend Property Workers As New List(Of IServiceWorker)
    Friend Property FileSystemWorker As New RemoteCommandsWorker
    Friend Property AuditWorker As AuditWorker

    Sub CreateWorkers()
        Dim fileworker As New RemoteCommandsWorker

        AuditWorker = New AuditWorker(Now.AddDays(-3), Now)
        Workers.Add(fileworker)
        Workers.Add(AuditWorker)
    End Sub

    Function GetWorker(Of t)() As t
        Return Workers.FirstOrDefault(Function(z) z.GetType() Is GetType(t))
    End Function

    Function GetCloudUri() As String
        Return AppConfiguration.GetInstance.CloudServer
    End Function
    Function GetSDCUri() As String
        Dim FCUri As String = AppConfiguration.GetInstance.WelroVoAddress & ":" & AppConfiguration.GetInstance.WelroVoPort & "/"
        FCUri = FCUri.Replace("*", "localhost")
        Dim retVal As String
        If Not FCUri.StartsWith("http://") Then
            retVal = "http://" & FCUri
        Else
            retVal = FCUri
        End If

        Return retVal
    End Function
    Function GetNextAuditPackage()
        If PendingInvoices.Count > 0 Then
            Dim package As InvoiceDbItem = PendingInvoices(0)
            PendingInvoices.RemoveAt(0)
            Return package
        Else
            Return Nothing
        End If
    End Function
    Function GetNextCommand()
        If CommandsToExecute.Count > 0 Then
            Dim item As Command = CommandsToExecute(0)
            CommandsToExecute.RemoveAt(0)
            Return item
        Else
            Return Nothing
        End If
    End Function

End Module
