Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-ins that the tests run against, on ports of their own: the host, the device and the
''' cloud in-process, and Debian's pyftpdlib as the FTP server. Started once for all tests.
''' </summary>
Public Class Servers
    Implements IDisposable
    Public Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "welrovo-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly Standins As Standins.Standins
    Private ReadOnly Ftp As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "ftp"))
        Dim settings = JObject.Parse(File.ReadAllText("standins.json"))
        settings("HostServerPort") = "19827"
        settings("WebServicePort") = "17788"
        settings("CloudService") = "http://127.0.0.1:19830"
        settings("WebServicePath") = Path.Combine(Folder, "welrovo")
        settings("UserSettings")("LocalAuditPath") = Path.Combine(Folder, "audit")
        Standins = New Standins.Standins(settings.ToString())
        Standins.Start()
        Ftp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 12121 -u uploader -P <ftp-password> -w -d " & Path.Combine(Folder, "ftp")) With {.UseShellExecute = False})
        Threading.Thread.Sleep(1500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ftp.Kill()
    End Sub
End Class

<CollectionDefinition("servers")>
Public Class ServersCollection
    Implements ICollectionFixture(Of Servers)
End Class
