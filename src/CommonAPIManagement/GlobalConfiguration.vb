Public Class GlobalConfiguration
    Public Shared Property AppState As New ApplicationState
    ''' <summary>
    ''' The folder that relative app sources in data.json are resolved against.
    ''' </summary>
    Public Shared Property ProjectPath As String = ""

    Public Class ApplicationState
        Public Property ftpServerUrl As String = ""
        Public Property ftpUserName As String = "uploader"
        Public Property ftpPassword As String = "<ftp-password>"
    End Class
End Class
