Imports Newtonsoft.Json

Namespace FileSystem
    ''' <summary>
    ''' Copies a project's folders for packing. A filters file (filters.json, webFilters.json,
    ''' desktopFilters.json) is a JSON array of name patterns, as VB's Like reads them, of the files
    ''' and folders to leave out; where it is missing, everything is copied.
    ''' </summary>
    Public Class FileServices
        Public Property Root As String
        Public Property Filters As New List(Of String)

        ''' <summary>
        ''' FTPManager passes False for both flags, and nothing in these files gives them a meaning.
        ''' </summary>
        Public Sub New(root As String, filtersFile As String, flagA As Boolean, flagB As Boolean)
            Me.Root = root
            If File.Exists(filtersFile) Then
                Filters = JsonConvert.DeserializeObject(Of List(Of String))(File.ReadAllText(filtersFile))
            End If
        End Sub

        ''' <summary>
        ''' A relative path is taken from base, or from the root where base is empty.
        ''' </summary>
        Public Function resolvePath(path As String, base As String) As String
            Return IO.Path.GetFullPath(IO.Path.Combine(If(String.IsNullOrEmpty(base), Root, base), path))
        End Function

        Public Sub copyFolder(source As String, target As String, overwrite As Boolean, recursive As Boolean)
            Directory.CreateDirectory(target)
            For Each f In Directory.GetFiles(source)
                Dim targetFile As String = Path.Combine(target, Path.GetFileName(f))
                If Not IsFiltered(f) AndAlso (overwrite OrElse Not File.Exists(targetFile)) Then
                    File.Copy(f, targetFile, True)
                End If
            Next
            If recursive Then
                For Each d In Directory.GetDirectories(source)
                    If Not IsFiltered(d) Then copyFolder(d, Path.Combine(target, Path.GetFileName(d)), overwrite, recursive)
                Next
            End If
        End Sub

        Private Function IsFiltered(fileOrFolder As String) As Boolean
            Return Filters.Any(Function(pattern) Path.GetFileName(fileOrFolder) Like pattern)
        End Function

        ''' <summary>
        ''' Empties the folder and keeps it.
        ''' </summary>
        Public Sub deleteAllFilesAndSubfolders(folder As String)
            If Not Directory.Exists(folder) Then Return
            For Each f In Directory.GetFiles(folder)
                File.Delete(f)
            Next
            For Each d In Directory.GetDirectories(folder)
                Directory.Delete(d, True)
            Next
        End Sub
    End Class
End Namespace
