' Keeps the program's settings in one shared instance whose defaults come from the property
' initializers. Initialize replaces that instance with the contents of appconfig.json in the
' application's base directory when the file exists. Serialize renders the current instance as
' indented JSON, and UpdateConfig writes a given configuration to that same file. Callers read
' settings through GetInstance, so values from the file are seen only after Initialize has run.
Imports System.Configuration.Install
Imports Newtonsoft.Json

Public Class AppConfiguration
    Property Version As String = "1.0.0.1"
    Property UID As String = ""
    Property HostServerAddress As String = "http://192.168.1.5"
    Property HostServerPort As String = "9827"
    Property WelroVoPort As String = "7788"
    Property WelroVoAddress As String = "http://192.168.1.5"
    Property Debugging As Boolean = False
    Property AuditInterval As TimeSpan = TimeSpan.Zero
    Property RemoteCommandsCheckInterval As TimeSpan = TimeSpan.FromSeconds(30)
    Property RemoteCommandsEnabled As Boolean = True
    Property LogCleanerEnabled As Boolean = True
    Property FiscalMiddlewareEnabled As Boolean = True
    Property IsLocalAudit As Boolean = False
    Property LocalAuditPath As String = ""

    Property CloudServer As String = "http://test.fiscal-cloud.example"
    Property WelroVoPath As String = "c:\inetpub\wwwroot\welrovo"
    Property FiscalMiddleWarePath As String = "P:\LPFR\MIDDLEWARE\"
    Property TimerInterval As TimeSpan = TimeSpan.FromSeconds(2)
    ''' <summary>
    ''' Created eagerly, so GetInstance returns a default instance even before Initialize runs.
    ''' </summary>
    Private Shared Property _instance As AppConfiguration = New AppConfiguration()
    Public Shared Function GetInstance() As AppConfiguration
        Return _instance
    End Function
    Public Shared Function Serialize() As String
        Return JsonConvert.SerializeObject(_instance, Formatting.Indented)
    End Function
    Public Shared Sub Initialize()
        If IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory + "/appconfig.json") = True Then
            Dim cfg As String = IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory + "/appconfig.json")
            Try
                ' If the file fails to parse or is blank, the current settings stay. Properties
                ' missing from the file keep their initializer values.
                _instance = If(Newtonsoft.Json.JsonConvert.DeserializeObject(Of AppConfiguration)(cfg), _instance)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Only writes the file. The shared instance is not changed until Initialize reads the file
    ''' again, and any write error is passed to the caller.
    ''' </summary>
    Public Shared Sub UpdateConfig(cfg As AppConfiguration)
        Try
            Dim str = JsonConvert.SerializeObject(cfg, Formatting.Indented)
            IO.File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory + "/appconfig.json", str)
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
