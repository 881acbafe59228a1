Namespace FileSystem
    Public Class Compression
        ''' <summary>
        ''' Zips the folder's contents into zipFile, replacing a zip of that name; False where it fails.
        ''' </summary>
        Public Shared Function CompressFolder(folder As String, zipFile As String) As Boolean
            Try
                If File.Exists(zipFile) Then File.Delete(zipFile)
                Global.System.IO.Compression.ZipFile.CreateFromDirectory(folder, zipFile)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
