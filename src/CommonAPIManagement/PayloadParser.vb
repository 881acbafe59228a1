Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class PayloadParser
    ''' <summary>
    ''' Reads a project's data.json; Nothing where the file is missing. FTPManager passes False for
    ''' both flags, and nothing in these files gives them another meaning.
    ''' </summary>
    Public Function Load(path As String, flagA As Boolean, flagB As Boolean) As RclPayload
        If Not File.Exists(path) Then Return Nothing
        Return JsonConvert.DeserializeObject(Of RclPayload)(File.ReadAllText(path))
    End Function

    Public Function loadConfig(path As String, flag As Boolean) As RclConfig
        Return New RclConfig With {.Data = JToken.Parse(File.ReadAllText(path))}
    End Function
End Class

Public Class RclConfig
    Public Property Data As JToken

    Public Function Serialize() As String
        Return Data.ToString(Formatting.Indented)
    End Function
End Class
