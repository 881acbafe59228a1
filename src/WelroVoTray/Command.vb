''' <summary>
''' A command that the signing device's web service lists and runs by its id.
''' </summary>
Public Class Command
    Public Property commandId As String
End Class

Public Class WelroVoCommand
End Class

Public Enum InvoiceStatus
    Accounted = 1
End Enum
