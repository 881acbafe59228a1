Public Class CloudManager
    ''' <summary>
    ''' The session code of the cloud sign-in, which is not in these files: whoever signs in sets it.
    ''' </summary>
    Public Shared Property Token As String = ""
End Class
