Imports Newtonsoft.Json

<ServiceTime(From:="0600", [To]:="0900")>
Public Class AutoLauncherService
    Inherits BaseService

End Class
