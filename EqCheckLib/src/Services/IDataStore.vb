' Generic asynchronous store contract for classes with a parameterless constructor. The add,
' update and delete calls return success flags, GetItemsAsync can force a refresh, and
' InitializeAsync, PullLatestAsync and SyncAsync cover setup and synchronisation.
Namespace Services
Interface IDataStore(Of T As {Class, New})
    Function AddItemAsync(item As T) As Task(Of Boolean)
    Function UpdateItemAsync(item As T) As Task(Of Boolean)
    Function DeleteItemAsync(item As T) As Task(Of Boolean)
    Function GetItemAsync(id As String) As Task(Of T)
    Function GetItemsAsync(Optional forceRefresh As Boolean = False) As Task(Of IEnumerable(Of T))

    Function InitializeAsync() As Task
    Function PullLatestAsync() As Task(Of Boolean)
    Function SyncAsync() As Task(Of Boolean)
End Interface
End Namespace
