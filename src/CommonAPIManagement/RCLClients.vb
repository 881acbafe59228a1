Public Class RCLClients
    ''' <summary>
    ''' The list of clients is not in these files: Placeholder stands in for it.
    ''' </summary>
    Public Enum ClientCodes
        Placeholder = 1
    End Enum

    Public Shared Function GetClientCode(name As String) As String
        Return CInt([Enum].Parse(GetType(ClientCodes), name, True)).ToString()
    End Function

    Public Shared Function GetClientName(code As String) As String
        Return [Enum].GetName(GetType(ClientCodes), Integer.Parse(code))
    End Function
End Class
