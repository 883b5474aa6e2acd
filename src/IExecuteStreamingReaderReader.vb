''' <summary>
''' The client's view of a streamed result: rows are pulled with Read, and Dispose raises
''' Disposed.
''' </summary>
Public Interface IExecuteStreamingReaderReader

    Event Disposed As EventHandler

    Function Read() As Boolean

    Sub Dispose()

End Interface
