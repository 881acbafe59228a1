Imports Newtonsoft.Json

''' <summary>
''' A project as its data.json describes it: services with their apps, sites with their web apps,
''' and desktop applications.
''' </summary>
Public Class RclPayload
    Public Property Name As String
    Public Property Version As String
    Public Property Client As String
    Public Property ClientId As String
    Public Property Services As New List(Of RclService)
    Public Property Sites As New List(Of RclSite)
    Public Property Applications As New List(Of RclApp)

    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function
End Class

Public Class RclService
    Public Property Applications As New List(Of RclServiceApp)
End Class

Public Class RclSite
    Public Property Applications As New List(Of RclWebApp)
End Class

Public Class RclApp
    Public Property Name As String
    Public Property PhysicalPath As String
    Public Property Source As String
    Public Property Config As String = ""
End Class

Public Class RclServiceApp
    Inherits RclApp
End Class

Public Class RclWebApp
    Inherits RclApp
End Class
