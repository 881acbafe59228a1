Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web
''' <summary>
''' Packs project data into a zip archive, uploads it over FTP into a folder tree built from client,
''' project, encoded version and uid, and then registers the uploaded file with the web API. During
''' each upload it reports byte progress through IProgressCounter.
''' </summary>
Public Class FTPManager
    Implements IProgressCounter

    Private Shared Property client As HttpClient = New HttpClient

    ''' <summary>
    ''' The size in bytes of the file being sent by UploadFile. Listeners read it together with
    ''' Progress when ProgressChanged fires.
    ''' </summary>
    Public Property Total As Integer Implements IProgressCounter.Total

    ''' <summary>
    ''' The number of bytes written so far in the current upload. It moves from 0 up to Total.
    ''' </summary>
    Public Property Progress As Integer Implements IProgressCounter.Progress

    ''' <summary>
    ''' Raised with the full FTP URL of the uploaded file. It fires once the request stream has been
    ''' closed, before the server's response is read.
    ''' </summary>
    Public Event uploadComplete(ByVal filename As String)

    Public Event ProgressChanged(sender As IProgressCounter) Implements IProgressCounter.ProgressChanged

    ''' <summary>
    ''' Sends a directory-listing request to a fixed server using the configured FTP credentials and
    ''' prints the status description. The incoming filename is replaced, and every exception is
    ''' swallowed.
    ''' </summary>
    Private Shared Sub Main(ByVal filename As String)
        filename = "files\temp.zip"

        ' Get the object used to communicate with the server.
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create("ftp://192.168.0.108:21"), FtpWebRequest)


        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.Credentials = New NetworkCredential(GlobalConfiguration.AppState.ftpUserName, GlobalConfiguration.AppState.ftpPassword)

        request.EnableSsl = False
        Try
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Console.WriteLine($"Upload File Complete, status {response.StatusDescription}")

            End Using
        Catch e As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The name of the filter file that PackData looks for inside dataPath. The default is
    ''' "filters.json"; the constructor overrides it only when given a non-empty value.
    ''' </summary>
    Public Property _filters As String = "filters.json"

    Public Sub New(Optional Filters As String = "")
        If Not String.IsNullOrEmpty(Filters) Then
            _filters = Filters
        End If
    End Sub

    ''' <summary>
    ''' Encodes the version as Base64 of its UTF-8 bytes, so it becomes a single folder name without
    ''' dots. For example, "1.0" is the bytes 0x31 0x2E 0x30, which encode to "MS4w".
    ''' </summary>
    Private Shared Function BuildFileVersion(version As String)
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(version))
    End Function

    ''' <summary>
    ''' Resolves both paths to absolute form and checks that the candidate starts with the base
    ''' folder. The comparison ignores case and requires exactly one trailing separator on the base,
    ''' so "files/temp/data2" does not match base "files/temp/data" and "files/temp/data/../x"
    ''' resolves outside and fails.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseFolder As String, candidate As String) As Boolean
        Dim basePath As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(candidate)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds ftpServerUrl/client/project/Base64(version)/uid/file and skips every empty segment.
    ''' For example, client "c1", project "P", version "1.0", no uid and target "a.zip" give
    ''' url/c1/P/MS4w/a.zip. An empty targetName leaves a trailing slash, which is how callers get
    ''' folder URLs.
    ''' </summary>
    Private Shared Function CombineFtpFolder(filename As String, targetName As String, fileVersion As String, clientCode As String, projectName As String, Optional uid As String = "")
        Return GlobalConfiguration.AppState.ftpServerUrl & "/" & If(String.IsNullOrEmpty(clientCode), "", clientCode & "/") & If(String.IsNullOrEmpty(projectName), "", projectName & "/") & If(String.IsNullOrEmpty(fileVersion), "", BuildFileVersion(fileVersion) & "/") & If(String.IsNullOrEmpty(uid), "", uid & "/") & Path.GetFileName(targetName)
    End Function

    ''' <summary>
    ''' Returns True only when the detailed listing succeeds. A WebException with status 404 or any
    ''' code of 500 and above returns False explicitly. Every other WebException falls off the end,
    ''' which also gives the Boolean default of False. Exceptions that are not WebExceptions
    ''' propagate.
    ''' </summary>
    Public Function DoesFolderExists(uploadFolder As String) As Boolean
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(uploadFolder), FtpWebRequest)

        request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
        request.Credentials = New NetworkCredential(GlobalConfiguration.AppState.ftpUserName, GlobalConfiguration.AppState.ftpPassword)

        request.EnableSsl = False
        Try
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Debug.WriteLine($"Upload File Complete, status {response.StatusDescription}")
                If Not response.StatusCode = 404 Then

                    Return True
                End If
            End Using
        Catch ex As WebException
            ' With FTP failures the server's reply is carried in the exception's Response, which
            ' is Nothing when no reply arrived at all, for example on a connection failure.
            Dim response As FtpWebResponse = ex.Response
            If Not response Is Nothing Then
                Debugger.Log("Ftp responded with errorCode: " & CInt(response.StatusCode))
                Debugger.Log("- " & response.StatusDescription)
                If CInt(response.StatusCode) >= 500 Or response.StatusCode = 404 Then
                    Return False
                End If
            End If

        End Try
    End Function

    ''' <summary>
    ''' Issues a single MakeDirectory request for the given URL. It returns True on success. On a
    ''' WebException the function falls through and returns Nothing, because it has no declared
    ''' type.
    ''' </summary>
    Public Function CreateFolder(path As String)
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(path), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.MakeDirectory
        request.Credentials = New NetworkCredential(GlobalConfiguration.AppState.ftpUserName, GlobalConfiguration.AppState.ftpPassword)

        request.EnableSsl = False
        Try
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Debug.WriteLine($"Upload File Complete, status {response.StatusDescription}")
                Return True
            End Using
        Catch ex As WebException

        End Try

    End Function
    ''' <summary>
    ''' Uploads the local file to a URL derived from the version, client, project and uid, creating
    ''' any missing folders first, and returns that URL. Read and stream errors propagate to the
    ''' caller.
    ''' </summary>
    Public Function UploadFile(filename As String, targetName As String, fileVersion As String, clientCode As String, projectName As String, Optional name As String = "", Optional uid As String = "")


        ' The server name is "data.zip" unless targetName is non-empty and either a name was given
        ' or targetName differs from "data.zip". So an empty targetName gives data.zip, and
        ' "app.zip" gives app.zip.
        Dim serverFilename As String = "data.zip"
        If (Not String.IsNullOrEmpty(name) Or targetName <> "data.zip") And targetName <> "" Then
            serverFilename = targetName
        End If


        Dim targetFilename As String = CombineFtpFolder(serverFilename, serverFilename, fileVersion, clientCode, projectName, uid)
        ' With empty file arguments CombineFtpFolder yields the folder URL that will hold the
        ' file, ending in a slash.
        Dim targetFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, uid)
        Debugger.Log("Trying to upload to {0}", targetFilename)

        'Check for the existance of the project folder
        If Not DoesFolderExists(targetFolder) Then
            Dim projectFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, uid)
            Dim fileVersionFolder As String = CombineFtpFolder("", "", fileVersion, clientCode, projectName, "")
            Dim projectNameFolder As String = CombineFtpFolder("", "", "", clientCode, projectName, "")
            Dim clientFolder As String = CombineFtpFolder("", "", "", clientCode, projectName, "")
            ' The folders are checked from the shortest path to the longest: client, then project,
            ' then encoded version, then uid. This way each MakeDirectory request targets a folder
            ' whose parent already exists, since one request creates only one level.
            Dim serverFolder As String = CombineFtpFolder("", "", "", clientCode, "", "")
            If DoesFolderExists(serverFolder) = False Then
                CreateFolder(serverFolder)
            End If
            If DoesFolderExists(clientFolder) = False Then
                CreateFolder(clientFolder)
            End If
            If DoesFolderExists(projectNameFolder) = False Then
                CreateFolder(projectNameFolder)
            End If
            If DoesFolderExists(fileVersionFolder) = False Then
                CreateFolder(fileVersionFolder)
            End If
            If DoesFolderExists(projectFolder) = False Then
                CreateFolder(projectFolder)

            End If
        End If
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(targetFilename), FtpWebRequest)


        request.Method = WebRequestMethods.Ftp.UploadFile
        request.Credentials = New NetworkCredential(GlobalConfiguration.AppState.ftpUserName, GlobalConfiguration.AppState.ftpPassword)
        ' The whole file is loaded into memory so that ContentLength can be set before the request
        ' stream is opened.
        Dim fileContents As Byte() = File.ReadAllBytes(filename)

        request.ContentLength = fileContents.Length
        request.EnableSsl = False
        Try
            Total = fileContents.Length
            Progress = 0
            RaiseEvent ProgressChanged(Me)
            Using requestStream = request.GetRequestStream
                Dim max = fileContents.Length
                ' The loop writes in 1024-byte chunks and updates Progress before each write. For
                ' 2500 bytes, the iterations write 1024, 1024 and 452 bytes, with Progress at
                ' 1024, 2048 and 2500. When the length is a multiple of 1024, including an empty
                ' file, the last iteration writes zero bytes.
                For i = 0 To max Step 1024

                    Dim partSize As Integer = (fileContents.Length - i)
                    If partSize > 1024 Then
                        partSize = 1024
                    End If
                    Progress = i + partSize
                    RaiseEvent ProgressChanged(Me)
                    requestStream.Write(fileContents, i, partSize)
                Next

            End Using
            ' Progress is set to Total explicitly, so listeners always see a final 100%
            ' notification even when the loop ended on a zero-length chunk.
            Progress = Total
            RaiseEvent ProgressChanged(Me)
            RaiseEvent uploadComplete(targetFilename)
        Catch e As Exception
            ' Rethrowing keeps the original stack trace, so upload failures reach
            ' UploadFileToServer's handler.
            Throw
        End Try

        ' Reading the response completes the FTP transfer exchange.
        Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
            Console.WriteLine($"Upload File Complete, status {response.StatusDescription}")

        End Using
        Return targetFilename
    End Function

    Public Function PackData(uploadtype As UploadType, clientID As String, dataPath As String, file As String, version As String, Optional serverFileName As String = "", Optional AppName As String = "")


        Dim payloadParser As New PayloadParser


        Dim dataFilename As String = "/data.json"
        ' Accepts dataPath either as the folder or as the path to data.json itself. The suffix is
        ' stripped so that dataPath & "/data.json" is not doubled.
        If dataPath.EndsWith("/data.json") Then
            dataPath = dataPath.Replace("/data.json", "")
        End If
        Dim currentPayload As RclPayload = payloadParser.Load(dataPath & dataFilename, False, False)
        If Not currentPayload Is Nothing Then
            If IsNumeric(clientID) Then
                ' A numeric clientID is mapped to the name of the ClientCodes member with that
                ' value, and the raw ID is also stored. A non-numeric clientID leaves both fields
                ' unchanged.
                currentPayload.Client = [Enum].GetName(GetType(RCLClients.ClientCodes), Integer.Parse(clientID))
                currentPayload.ClientId = clientID

            End If

        Else
            Debugger.Log("ERROR >> Project cannot be uploaded")
            Return False
        End If


        If Not Directory.Exists("files/temp") Then Directory.CreateDirectory("files/temp")
        If Not Directory.Exists("files/temp/data") Then Directory.CreateDirectory("files/temp/data")
        Dim fileServices As FileSystem.FileServices = Nothing
        ' A filter file present in dataPath takes priority. Otherwise each non-empty list replaces
        ' the previous choice, so Applications beats Sites and Sites beats Services.
        If System.IO.File.Exists(dataPath & "/" & _filters) Then
            fileServices = New FileSystem.FileServices(dataPath, dataPath & "/" & _filters, False, False)
        Else
            If currentPayload.Services.Count > 0 Then
                fileServices = New FileSystem.FileServices(dataPath, _filters, False, False)
            End If
            If currentPayload.Sites.Count > 0 Then
                fileServices = New FileSystem.FileServices(dataPath, "webFilters.json", False, False)

            End If
            If currentPayload.Applications.Count > 0 Then
                fileServices = New FileSystem.FileServices(dataPath, "desktopFilters.json", False, False)

            End If

        End If
        ' The temp folder is emptied before packing, so the archive holds only what this call
        ' produces.
        fileServices.deleteAllFilesAndSubfolders("files/temp/")
        For Each Service As RclService In currentPayload.Services
            For Each [App] As RclServiceApp In Service.Applications
                ' When AppName is given, only the app whose name matches it case-insensitively is
                ' packed; the other apps are skipped.
                If Not String.IsNullOrEmpty(AppName) Then
                    If Not [App].Name.ToLower = AppName.ToLower Then

                        Continue For
                    End If
                End If

                Dim appDir As String = "files/temp/data/" & [App].Name
                Dim payloadDir As String = "files/temp/"
                ' The app name becomes part of a folder path, so a name containing ".." or
                ' separators that resolves outside files/temp/data aborts the whole pack.
                If Not IsInsideFolder("files/temp/data/", appDir) Then
                    Debugger.Log("ERROR >> Project cannot be uploaded")
                    Return False
                End If

                If Not Directory.Exists(appDir) Then Directory.CreateDirectory(appDir)

                Dim cfgPhysicalPath As String = fileServices.resolvePath([App].PhysicalPath, "")

                Dim sourcePhysicalPath As String = [App].Source
                Dim resolvedSourcePath As String = fileServices.resolvePath(sourcePhysicalPath, GlobalConfiguration.ProjectPath)
                ' Config uploads skip copying the sources. Only the config files and the path
                ' rewrites below apply to them.
                If uploadtype = FTPManager.UploadType.Application Or uploadtype = FTPManager.UploadType.Project Then
                    fileServices.copyFolder(resolvedSourcePath, appDir, False, True)
                End If

                If Not [App].Config = "" Then
                    ' The config path is relative to files/temp, and it is checked the same way
                    ' before anything is written there.
                    If Not IsInsideFolder(payloadDir, payloadDir & [App].Config) Then
                        Debugger.Log("ERROR >> Project cannot be uploaded")
                        Return False
                    End If
                    ' The config is read from the project folder, re-serialized, and written to
                    ' the same relative path inside the temp folder.
                    Dim config = payloadParser.loadConfig(dataPath & "/" & [App].Config, False)
                    Dim cfgData As Object = config.Serialize
                    System.IO.File.WriteAllText(payloadDir & [App].Config, cfgData)
                End If
                ' The paths are rewritten to be relative to the archive root, so the packed
                ' data.json points at the copied folder data\<Name> rather than the original
                ' location.
                [App].PhysicalPath = "data\" & [App].Name
                [App].Source = "data\" & [App].Name

            Next
        Next

        For Each site As RclSite In currentPayload.Sites
            For Each webApp As RclWebApp In site.Applications
                If Not String.IsNullOrEmpty(AppName) Then
                    If Not webApp.Name.ToLower = AppName.ToLower Then

                        Continue For
                    End If
                End If
                ' The same steps as for services, except that the folders are resolved to full
                ' paths and an empty Source falls back to PhysicalPath.
                Dim appDir As String = New DirectoryInfo("files/temp/data/" & webApp.Name).FullName
                Dim payloadDir As String = New DirectoryInfo("files/temp/").FullName
                If Not IsInsideFolder("files/temp/data/", appDir) Then
                    Debugger.Log("ERROR >> Project cannot be uploaded")
                    Return False
                End If

                If Not Directory.Exists(appDir) Then Directory.CreateDirectory(appDir)

                Dim sourcePhysicalPath As String = webApp.Source
                If String.IsNullOrEmpty(sourcePhysicalPath) Then
                    sourcePhysicalPath = webApp.PhysicalPath
                End If
                Dim resolvedSourcePath As String = fileServices.resolvePath(sourcePhysicalPath, GlobalConfiguration.ProjectPath)
                If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
                    fileServices.copyFolder(resolvedSourcePath, appDir, False, True)
                End If
                If Not webApp.Config = "" Then
                    If Not IsInsideFolder(payloadDir, payloadDir & webApp.Config) Then
                        Debugger.Log("ERROR >> Project cannot be uploaded")
                        Return False
                    End If
                    Dim config = payloadParser.loadConfig(dataPath & "/" & webApp.Config, False)
                    Dim cfgData As Object = config.Serialize
                    System.IO.File.WriteAllText(payloadDir & webApp.Config, cfgData)
                End If
                webApp.PhysicalPath = "data\" & webApp.Name
                webApp.Source = "data\" & webApp.Name
            Next
        Next

        ' Desktop applications follow the same steps as sites, with Source falling back to
        ' PhysicalPath.
        For Each app As RclApp In currentPayload.Applications
            If Not String.IsNullOrEmpty(AppName) Then
                If Not app.Name.ToLower = AppName.ToLower Then

                    Continue For
                End If
            End If
            Dim appDir As String = New DirectoryInfo("files/temp/data/" & app.Name).FullName
            Dim payloadDir As String = New DirectoryInfo("files/temp/").FullName
            If Not IsInsideFolder("files/temp/data/", appDir) Then
                Debugger.Log("ERROR >> Project cannot be uploaded")
                Return False
            End If

            If Not Directory.Exists(appDir) Then Directory.CreateDirectory(appDir)

            Dim sourcePhysicalPath As String = app.Source
            If String.IsNullOrEmpty(sourcePhysicalPath) Then
                sourcePhysicalPath = app.PhysicalPath
            End If
            Dim resolvedSourcePath As String = fileServices.resolvePath(sourcePhysicalPath, GlobalConfiguration.ProjectPath)
            If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
                fileServices.copyFolder(resolvedSourcePath, appDir, False, True)
            End If

            If Not app.Config = "" Then
                If Not IsInsideFolder(payloadDir, payloadDir & app.Config) Then
                    Debugger.Log("ERROR >> Project cannot be uploaded")
                    Return False
                End If
                Dim config = payloadParser.loadConfig(dataPath & "/" & app.Config, False)
                Dim cfgData As Object = config.Serialize
                System.IO.File.WriteAllText(payloadDir & app.Config, cfgData)
            End If
            app.PhysicalPath = "data\" & app.Name
            app.Source = "data\" & app.Name
        Next

        Dim payload As String = currentPayload.Serialize
        Dim tempDir = New DirectoryInfo("files/temp/").FullName
        Dim projDir = New DirectoryInfo("files/").FullName
        ' data.json is only written for Project and Application uploads. A Config archive contains
        ' just the config files.
        If uploadtype = UploadType.Application Or uploadtype = UploadType.Project Then
            System.IO.File.WriteAllText(tempDir & "data.json", payload)
        End If

        ' Any earlier archive with the same name is deleted first. A failed delete is ignored, and
        ' compression then runs anyway.
        If System.IO.File.Exists(projDir & file) Then
            Try
                System.IO.File.Delete(Path.GetFullPath(projDir & file))
            Catch ex As Exception

            End Try
        End If


        FileSystem.Compression.CompressFolder(tempDir, projDir & file)

        Return currentPayload

    End Function
    Public Function PackAndUpload(uploadtype As UploadType, clientID As String, dataPath As String, file As String, version As String, Optional serverFileName As String = "", Optional AppName As String = "", Optional uid As String = "")


        Dim tempDir = New DirectoryInfo("files/temp/").FullName
        Dim projDir = New DirectoryInfo("files/").FullName


        ' PackData returns False on failure. TryCast turns that into Nothing, which is what the
        ' check below tests for.
        Dim currentPayload As RclPayload = TryCast(PackData(uploadtype, clientID, dataPath, file, version, serverFileName, AppName), RclPayload)

        If Not currentPayload Is Nothing Then
            version = currentPayload.Version

            If IsNumeric(clientID) Then
                currentPayload.Client = [Enum].GetName(GetType(RCLClients.ClientCodes), Integer.Parse(clientID))
                currentPayload.ClientId = clientID

            End If

        Else
            Debugger.Log("ERROR >> Project cannot be uploaded")
            Return False
        End If


        Dim ok As Boolean = FileSystem.Compression.CompressFolder(tempDir, projDir & file)


        If ok Then

            UploadFileToServer(projDir & file, serverFileName, currentPayload.Version, currentPayload.Client, currentPayload.Name, AppName, uid)
        Else


        End If

    End Function
    ''' <summary>
    ''' Converts a non-numeric client into its code, and then looks up the client name from that
    ''' code. The FTP folder uses the client name, while the web registration uses the code. Any
    ''' exception is logged and swallowed, so callers get no failure signal.
    ''' </summary>
    Private Function UploadFileToServer(filename As String, targetName As String, fileVersion As String, clientCode As String, projectName As String, Optional name As String = "", Optional uid As String = "")
        Try

            Dim clientName As String = ""

            If Not IsNumeric(clientCode) Then
                clientCode = RCLClients.GetClientCode(clientCode)
                clientName = RCLClients.GetClientName(clientCode)
            Else
                clientName = RCLClients.GetClientName(clientCode)
            End If

            ' The returned URL is the full FTP path of the uploaded file. It is passed on so the
            ' server records exactly where the file landed.
            Dim targetUrl As String = UploadFile(filename, targetName, fileVersion, clientName, projectName, name, uid)
            Debugger.Log("Upload complete # " & filename)
            Debugger.Log("Uploading {0}, {1}, {2}, {3}", clientCode, filename, projectName, fileVersion, name)


            Dim cleanFilename As String = targetUrl.Replace(UpdaterGlobals.URL_FTP, "")


            AddFileToServer(clientCode, targetUrl, projectName, fileVersion, name, uid)
        Catch ex As Exception
            Debugger.Log("Error while uploading to ftp server.")
            Debugger.Log("-" & ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Posts a record of the uploaded file to /api/file/&lt;clientCode&gt;, authenticated by the
    ''' session token as a cookie. The call is fire-and-forget: the method returns before the POST
    ''' finishes, and the continuation logs the outcome and disposes the client.
    ''' </summary>
    Public Sub AddFileToServer(clientCode As String, filename As String, project As String, Optional version As String = "", Optional name As String = "", Optional uid As String = "")

        Dim handler = New HttpClientHandler
        handler.CookieContainer.Add(New Uri(UpdaterGlobals.URL_WEB), New Cookie("SessionCode", HttpUtility.UrlEncode(CloudManager.Token)))

        Dim client = New HttpClient(handler)

        Dim serverFileName As String = Path.GetFileName(filename)
        Dim folder As String = Path.GetDirectoryName(filename)
        Dim uri As New Uri(filename)
        Dim file As String = uri.AbsolutePath


        client.DefaultRequestHeaders.Add("Cookie", "SessionCode=" & CloudManager.Token)

        Dim serverObj As ServerObj = New ServerObj With {
            .Data = file,
            .Version = version,
            .ProjectName = project,
            .ClientCode = clientCode,
            .Name = If(String.IsNullOrEmpty(name), Nothing, name),
            .uid = If(String.IsNullOrEmpty(uid), Nothing, uid)}

        Dim payload As StringContent = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(serverObj), Encoding.UTF8, "application/json")


        client.PostAsync(UpdaterGlobals.URL_WEB & "/api/file/" & clientCode, payload) _
             .ContinueWith(Sub(e As Task(Of HttpResponseMessage))
                               ' The checks run in this order because Result may only be read when
                               ' the task neither was cancelled nor faulted.
                               If e.IsCanceled Then
                                   Debugger.Log("Error while saving file to cloud >> " & project & " v" & version)
                               ElseIf e.IsFaulted OrElse Not e.Result.IsSuccessStatusCode Then
                                   Debugger.Log("Error while saving file to cloud >> " & project & " v" & version)
                                   Debugger.Log("-" & If(e.IsFaulted, e.Exception.GetBaseException().Message, CInt(e.Result.StatusCode) & " " & e.Result.ReasonPhrase))
                               ElseIf e.IsCompleted Then
                                   Debugger.Log("Successfully saved file to cloud >> " & project & " v" & version)
                                   Debugger.Log("- Client: " & clientCode)
                                   Debugger.Log("- URL: " & UpdaterGlobals.URL_WEB & "/api/file/" & clientCode)
                               End If
                               ' The HttpClient is disposed here rather than by the caller,
                               ' because the request is still in flight when AddFileToServer
                               ' returns.
                               client.Dispose()
                           End Sub)

    End Sub
    ''' <summary>
    ''' The JSON body sent to the file API. Property names map directly to JSON keys, including the
    ''' lowercase uid.
    ''' </summary>
    Private Class ServerObj
        Public Property Data As String = ""
        Public Property ProjectName As String = ""
        Public Property ClientCode As String = ""
        Public Property uid As String = ""
        Public Property Version As String = ""

        Public Property Name As String = ""
    End Class
    ''' <summary>
    ''' Selects what PackData copies. Project and Application copy the app folders and write
    ''' data.json, while Config packs only the referenced config files.
    ''' </summary>
    Public Enum UploadType
        Project = 0
        Application = 1
        Config = 2
    End Enum
End Class
