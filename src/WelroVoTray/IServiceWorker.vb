''' <summary>
''' A worker that the service's timer runs: Work is called on each tick.
''' </summary>
Public Interface IServiceWorker
    Property DataSource As IServiceDataSource
    Property IsRunning As Boolean
    Property Enabled As Boolean
    Sub Work()
End Interface

Public Interface IServiceWorker(Of T)
    Inherits IServiceWorker
    Function Complete(Item As T) As Boolean
    Function Complete() As Boolean
End Interface

''' <summary>
''' The queue a worker takes its items from; GetDataSource reloads it and GetNext takes the next item.
''' </summary>
Public Interface IServiceDataSource
    Property RefreshInterval As TimeSpan
    Property PreviousRefresh As Date
    Property DataSource As IList
    Property Worker As IServiceWorker
    Function GetDataSource() As IList
    Function GetNext(Of T)() As T
End Interface

Public Interface IServiceDataSource(Of T)
    Inherits IServiceDataSource
    Shadows Property Worker As IServiceWorker(Of T)
    Property From As DateTime
    Property [To] As DateTime
End Interface

''' <summary>
''' Runs after a worker has completed an item (Process(invoiceId)) or a pass (Process()).
''' </summary>
Public Interface IServiceFinalizer(Of T)
    Function Process(invoiceId As String) As T
    Function Process() As T
End Interface
