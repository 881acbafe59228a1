Imports System.IO.Compression
Imports CommonAPI.Management
Imports Newtonsoft.Json.Linq

''' <summary>
''' All classes in the "servers" collection share one Servers fixture. Test parallelization is
''' disabled, so tests run one at a time; they share the static globals set below.
''' </summary>
<Collection("servers")>
Public Class FtpTests
    Private ReadOnly Servers As Servers
    Private ReadOnly ProjectFolder As String = Path.Combine(Servers.Folder, "project")
    Private ReadOnly Manager As New FTPManager

    ''' <summary>
    ''' A project with a service app, a web app and a desktop app, each with a source folder and a
    ''' config file.
    ''' </summary>
    Public Sub New(servers As Servers)
        ' xUnit makes a new instance for each test, so this constructor runs before every test. It
        ' resets the globals and rewrites data.json, but files a test added to the project folder
        ' (filters.json, debug.log) stay.
        Me.Servers = servers
        GlobalConfiguration.AppState = New GlobalConfiguration.ApplicationState With {.ftpServerUrl = "ftp://127.0.0.1:12121"}
        UpdaterGlobals.URL_FTP = "ftp://127.0.0.1:12121"
        UpdaterGlobals.URL_WEB = "http://127.0.0.1:19830"
        CloudManager.Token = "session-1"
        GlobalConfiguration.ProjectPath = ProjectFolder
        ' For each app, this writes src/<app>/<app>.bin and a <app>.json config at the project
        ' root; data.json names these by relative paths.
        For Each app In {"Sync", "Web", "Till"}
            Directory.CreateDirectory(Path.Combine(ProjectFolder, "src", app))
            File.WriteAllText(Path.Combine(ProjectFolder, "src", app, app & ".bin"), app)
            File.WriteAllText(Path.Combine(ProjectFolder, app & ".json"), "{""app"": """ & app & """}")
        Next
        File.WriteAllText(Path.Combine(ProjectFolder, "data.json"), "{""Name"": ""Shop"", ""Version"": ""1.2.0"", ""Client"": ""Placeholder"",
            ""Services"": [{""Applications"": [{""Name"": ""Sync"", ""PhysicalPath"": ""bin"", ""Source"": ""src/Sync"", ""Config"": ""Sync.json""}]}],
            ""Sites"": [{""Applications"": [{""Name"": ""Web"", ""PhysicalPath"": ""site"", ""Source"": ""src/Web"", ""Config"": ""Web.json""}]}],
            ""Applications"": [{""Name"": ""Till"", ""PhysicalPath"": ""till"", ""Source"": ""src/Till"", ""Config"": ""Till.json""}]}")
    End Sub

    ''' <summary>
    ''' Opens a zip under files/ relative to the working directory. It turns backslashes into
    ''' forward slashes, drops folder entries and sorts ordinally, so "Sync.json" comes before
    ''' "data.json" because capitals sort first.
    ''' </summary>
    Private Shared Function Entries(zip As String) As String()
        Using archive = ZipFile.OpenRead(Path.GetFullPath("files/" & zip))
            Return archive.Entries.Select(Function(z) z.FullName.Replace("\", "/")).Where(Function(z) Not z.EndsWith("/")).OrderBy(Function(z) z, StringComparer.Ordinal).ToArray()
        End Using
    End Function

    Private Shared Function Logged(action As Action) As String
        Dim output As New StringWriter, console = System.Console.Out
        System.Console.SetOut(output)
        action()
        System.Console.SetOut(console)
        Return output.ToString()
    End Function

    <Fact>
    Public Sub PackDataZipsTheProjectWithItsAppsRepointed()
        ' The *.log filter leaves out debug.log, so data/Sync holds only Sync.bin in the expected
        ' entries.
        File.WriteAllText(Path.Combine(ProjectFolder, "filters.json"), "[""*.log""]")
        File.WriteAllText(Path.Combine(ProjectFolder, "src", "Sync", "debug.log"), "left out")
        Dim payload As RclPayload = Manager.PackData(FTPManager.UploadType.Project, "1", ProjectFolder & "/data.json", "project.zip", "")
        ' The config files and data.json sit at the zip root, and each app's source sits under
        ' data/<Name>.
        Assert.Equal({"Sync.json", "Till.json", "Web.json", "data.json", "data/Sync/Sync.bin", "data/Till/Till.bin", "data/Web/Web.bin"}, Entries("project.zip"))
        Dim packed = JObject.Parse(File.ReadAllText("files/temp/data.json"))
        ' In the packed data.json, Source and PhysicalPath become data\<Name>, with a backslash,
        ' whatever they were before ("src/Sync", "till").
        Assert.Equal("data\Sync", CStr(packed("Services")(0)("Applications")(0)("Source")))
        Assert.Equal("data\Till", CStr(packed("Applications")(0)("PhysicalPath")))
        ' Client is kept as data.json gives it. ClientId "1" equals both the second argument and
        ' the code that RCLClients gives Placeholder.
        Assert.Equal({"Placeholder", "1"}, {payload.Client, payload.ClientId})
    End Sub

    <Fact>
    Public Sub AppNameAndConfigPackOnlyWhatTheyName()
        ' The lowercase "web" still picks the app named "Web", and only that app and its config
        ' are packed. In the Config case, the folder is passed instead of data.json, and only the
        ' config files are packed.
        Manager.PackData(FTPManager.UploadType.Application, "", ProjectFolder & "/data.json", "web.zip", "", AppName:="web")
        Assert.Equal({"Web.json", "data.json", "data/Web/Web.bin"}, Entries("web.zip"))
        Manager.PackData(FTPManager.UploadType.Config, "", ProjectFolder, "config.zip", "")
        Assert.Equal({"Sync.json", "Till.json", "Web.json"}, Entries("config.zip"))
    End Sub

    <Fact>
    Public Sub AMissingProjectOrAnAppLeavingTheFolderIsRefused()
        Dim result As Object = Nothing
        ' A folder without data.json is refused: the error is logged and the result is the Boolean
        ' False, not a payload, which is why result is an Object.
        Assert.Contains("ERROR >> Project cannot be uploaded", Logged(Sub() result = Manager.PackData(FTPManager.UploadType.Project, "", Path.Combine(Servers.Folder, "none"), "x.zip", "")))
        Assert.Equal(False, result)
        ' An app named "../x" would put its copy outside the temp folder. The test expects a
        ' refusal and nothing left at files/temp/x.
        File.WriteAllText(Path.Combine(ProjectFolder, "data.json"), "{""Applications"": [{""Name"": ""../x"", ""Source"": ""src/Till""}]}")
        Assert.Contains("ERROR >> Project cannot be uploaded", Logged(Sub() result = Manager.PackData(FTPManager.UploadType.Project, "", ProjectFolder, "x.zip", "")))
        Assert.Equal(False, result)
        Assert.False(Directory.Exists("files/temp/x"))
    End Sub

    <Fact>
    Public Sub PackAndUploadPutsTheZipOnTheServerAndRegistersIt()
        Dim progress As New List(Of Integer), completed As String = Nothing
        ' Every reported Progress is collected. The last one must equal Total, which must equal
        ' the uploaded file's size.
        AddHandler Manager.ProgressChanged, Sub(sender) progress.Add(sender.Progress)
        AddHandler Manager.uploadComplete, Sub(filename) completed = filename
        Dim registered = Servers.Standins.Files.Count
        Manager.PackAndUpload(FTPManager.UploadType.Project, "1", ProjectFolder, "shop.zip", "", "shop.zip", "Web", "uid-1")
        ' The server path is client, project name, a folder made from the version, then uid and
        ' file name, below the FTP root folder.
        Dim uploaded = Path.Combine(Servers.Folder, "ftp/Placeholder/Shop/MS4yLjA=/uid-1/shop.zip")
        ' The file on the FTP server's disk must match the local zip byte for byte.
        Assert.Equal(File.ReadAllBytes("files/shop.zip"), File.ReadAllBytes(uploaded))
        Assert.Equal(New FileInfo(uploaded).Length, Manager.Total)
        Assert.Equal(Manager.Total, progress.Last())
        Assert.Equal("ftp://127.0.0.1:12121/Placeholder/Shop/MS4yLjA=/uid-1/shop.zip", completed)
        ' Registration with the web API may finish after PackAndUpload returns. The test polls up
        ' to 50 times, 100 ms apart, about 5 s in all, for a new record.
        For i = 1 To 50
            If Servers.Standins.Files.Count > registered Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim received = Servers.Standins.Files.Last()
        Assert.Equal({"/Placeholder/Shop/MS4yLjA=/uid-1/shop.zip", "1.2.0", "Shop", "1", "Web", "uid-1", "1", "session-1"},
                     {"Data", "Version", "ProjectName", "ClientCode", "Name", "uid", "clientCode", "SessionCode"}.Select(Function(z) CStr(received(z))))
    End Sub

    <Fact>
    Public Sub FoldersAreListedMadeAndFilledOnTheirOwn()
        ' The ticks give a new folder name on every run, so the folder can't already exist from an
        ' earlier run.
        Dim folder = "ftp://127.0.0.1:12121/Placeholder-" & Now.Ticks & "/"
        Assert.False(Manager.DoesFolderExists(folder))
        Assert.True(Manager.CreateFolder(folder))
        Assert.True(Manager.DoesFolderExists(folder))
        Dim local = Path.Combine(Servers.Folder, "notes.txt")
        File.WriteAllText(local, "release notes")
        ' The given name "notes.txt" is kept, below Placeholder/Docs, the version folder and
        ' uid-2.
        Dim target As String = Manager.UploadFile(local, "notes.txt", "3.0", "Placeholder", "Docs", "", "uid-2")
        Assert.Equal("ftp://127.0.0.1:12121/Placeholder/Docs/My4w/uid-2/notes.txt", target)
        Assert.Equal("release notes", File.ReadAllText(Path.Combine(Servers.Folder, "ftp/Placeholder/Docs/My4w/uid-2/notes.txt")))
        ' With an empty name and "notes" passed, the expected target file is data.zip.
        Assert.Equal("ftp://127.0.0.1:12121/Placeholder/Docs/My4w/uid-3/data.zip", Manager.UploadFile(local, "", "3.0", "Placeholder", "Docs", "notes", "uid-3"))
        ' With a wrong password, DoesFolderExists gives False even for the folder just made, so a
        ' failed login looks the same as a missing folder.
        GlobalConfiguration.AppState.ftpPassword = "not-the-password"
        Assert.False(Manager.DoesFolderExists(folder))
    End Sub

    <Fact>
    Public Sub AddFileToServerPostsTheFileWithTheSessionCookieOrLogsWhyItCannot()
        Dim registered = Servers.Standins.Files.Count
        ' No uid is passed here, so the body has none and CStr of the missing field gives Nothing.
        Manager.AddFileToServer("1", "ftp://127.0.0.1:12121/Placeholder/Shop/v/a.zip", "Shop", "1.0")
        For i = 1 To 50
            If Servers.Standins.Files.Count > registered Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Dim received = Servers.Standins.Files.Last()
        Assert.Equal({"/Placeholder/Shop/v/a.zip", "1.0", "Shop", Nothing, "session-1"}, {"Data", "Version", "ProjectName", "uid", "SessionCode"}.Select(Function(z) CStr(received(z))))
        Dim output = Logged(Sub()
                                For Each url In {"http://127.0.0.1:19830/none", "http://127.0.0.1:19831"}
                                    UpdaterGlobals.URL_WEB = url
                                    Manager.AddFileToServer("1", "ftp://127.0.0.1:12121/Placeholder/Shop/v/a.zip", "Shop", "1.0")
                                    Threading.Thread.Sleep(1000)
                                Next
                            End Sub)
        ' For the 404, the log holds the project and "v" plus the version, then "-404 Not Found"
        ' on the next line.
        Assert.Contains("Error while saving file to cloud >> Shop v1.0" & Environment.NewLine & "-404 Not Found", output)
        ' Split gives one more piece than there are matches. Exactly two messages are expected,
        ' one per URL, so the unreachable port must log as well.
        Assert.Equal(2, Split(output, "Error while saving file to cloud").Length - 1)
    End Sub
End Class
