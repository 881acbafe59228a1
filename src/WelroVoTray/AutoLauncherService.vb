Imports Newtonsoft.Json

<ServiceTime(From:="0600", [To]:="0900")>
Public Class AutoLauncherService
    Inherits BaseService

End Class

Public Class BaseService
End Class

''' <summary>
''' The hours, as "hhmm", between which a service runs.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class ServiceTimeAttribute
    Inherits Attribute
    Public Property From As String
    Public Property [To] As String
End Class
