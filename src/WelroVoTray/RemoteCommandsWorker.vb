''' <summary>
''' While RemoteCommandsEnabled, fetches the device's commands every RemoteCommandsCheckInterval and
''' runs the queue one command per Work; ExecuteNextCommand saves the results once the queue is done.
''' </summary>
Public Class RemoteCommandsWorker
    Implements IServiceWorker
    Public Property DataSource As IServiceDataSource Implements IServiceWorker.DataSource
    Public Property IsRunning As Boolean Implements IServiceWorker.IsRunning
    Public Property Enabled As Boolean Implements IServiceWorker.Enabled
    Private Property PreviousCheck As Date

    Public Sub Work() Implements IServiceWorker.Work
        If Not AppConfiguration.GetInstance.RemoteCommandsEnabled Then Return
        If Now - PreviousCheck >= AppConfiguration.GetInstance.RemoteCommandsCheckInterval Then
            PreviousCheck = Now
            NetworkWorker.GetInstance.GetLocalCommands()
        End If
        NetworkWorker.GetInstance.ExecuteNextCommand()
        ' The results are saved in the pass that ran the last command: a later fetch of an empty list
        ' would clear CommandsRunning first.
        If CommandsToExecute.Count = 0 Then NetworkWorker.GetInstance.ExecuteNextCommand()
    End Sub
End Class
