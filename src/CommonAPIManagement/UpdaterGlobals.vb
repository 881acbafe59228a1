''' <summary>
''' Shared base addresses of the FTP server and the web API, empty until assigned.
''' </summary>
Public Class UpdaterGlobals
    Public Shared Property URL_FTP As String = ""
    Public Shared Property URL_WEB As String = ""
End Class
