''' <summary>
''' Counts progress as Progress out of Total, and raises ProgressChanged with the counter itself as
''' sender.
''' </summary>
Public Interface IProgressCounter
    Property Total As Integer
    Property Progress As Integer
    Event ProgressChanged(sender As IProgressCounter)
End Interface
