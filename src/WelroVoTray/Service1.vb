Imports System.ServiceProcess

''' <summary>
''' The Windows service that ProjectInstaller installs as Service1.
''' </summary>
Public Class Service1
    Inherits ServiceBase
    ''' <summary>
    ''' With AutoReset off, each Start gives exactly one Elapsed. Timer_Elapsed calls Start again
    ''' only after its pass ends, so two passes never overlap, even when a pass takes longer than
    ''' the interval.
    ''' </summary>
    Private WithEvents Timer As New Timers.Timer With {.AutoReset = False}

    Shared Sub Main()
        ServiceBase.Run(New Service1)
    End Sub

    Public Sub New()
        ServiceName = "Service1"
    End Sub

    Protected Overrides Sub OnStart(args() As String)
        AppConfiguration.Initialize()
        Dim network = NetworkWorker.GetInstance
        ' Each start-up call runs in its own Try, in this array order. If one fails, for example
        ' because a server can't be reached, the calls after it still run and the service still
        ' starts.
        For Each startCall As Action In {Sub() network.EmitVersion(AppConfiguration.GetInstance.Version), AddressOf network.GetConfiguration,
                AddressOf network.CheckWebService, AddressOf network.CheckMainServer, AddressOf network.GetToken, AddressOf network.GetInitCommands}
            Try
                startCall()
            Catch ex As Exception
            End Try
        Next
        CreateWorkers()
        ' FiscalMiddleware is added only when enabled, and only after the workers that
        ' CreateWorkers set up.
        If AppConfiguration.GetInstance.FiscalMiddlewareEnabled Then Workers.Add(New FiscalMiddleware(AppConfiguration.GetInstance.TimerInterval))
        ' TimerInterval is a TimeSpan, so 5 seconds gives 5000 ms. The interval counts from each
        ' restart, so the time a pass takes is added between passes.
        Timer.Interval = AppConfiguration.GetInstance.TimerInterval.TotalMilliseconds
        Timer.Start()
    End Sub

    ''' <summary>
    ''' One pass over the workers; the timer starts again when it is done.
    ''' </summary>
    Private Sub Timer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles Timer.Elapsed
        For Each worker In Workers
            ' A failing worker is passed over, so the remaining workers still run and the restart
            ' below is still reached. Without the Try, an exception would leave Timer_Elapsed
            ' before Start, and the timer would stay stopped.
            Try
                worker.Work()
            Catch ex As Exception
            End Try
        Next
        Timer.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Timer.Stop()
    End Sub
End Class
