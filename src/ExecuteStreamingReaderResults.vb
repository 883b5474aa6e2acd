''' <summary>
''' On the server this holds the open reader and its command until the results are written. On the
''' client it wraps the incoming stream, which must stay open while rows are read.
''' </summary>
Public Class ExecuteStreamingReaderResults
	Inherits BaseResults

    Private _returnReader As System.Data.IDataReader
    Private _returnCommand As System.Data.Common.DbCommand
    Private _returnData As ExecuteStreamingReaderReader

    Public ReadOnly Property ReturnData As ExecuteStreamingReaderReader
        Get
            Return _returnData
        End Get
    End Property

	Protected Overrides Sub ReadDataFromStreamCore(ByVal reader As System.IO.BinaryReader, ByVal dataSourceKey As String)
        ' No rows are read at this point; they are pulled from the stream later through
        ' ReturnData.
        _returnData = New ExecuteStreamingReaderReader(reader)
	End Sub

	Public Overrides ReadOnly Property SupportsOutputParameters() As Boolean
		Get
            Return False
		End Get
	End Property

    Public Shared Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteStreamingReaderResults
        Dim NewObject As New ExecuteStreamingReaderResults()
        NewObject.ReadDataFromStream(Reader, dataSourceKey)
        Return NewObject
    End Function

    Public Sub SetReturnReaderForStreaming(ByVal reader As System.Data.IDataReader, ByVal command As System.Data.Common.DbCommand)
        Me._returnReader = reader
        Me._returnCommand = command
    End Sub

	Protected Overrides Sub WriteDataToStreamCore(ByVal writer As System.IO.BinaryWriter, ByVal dataSourceKey As String)
        ' The rows are streamed whatever the data source's serialization type.
        ' A False return flags the failure to the client without passing any exception
        ' details.
        If Not StreamingDataSerializer.SerializeDataSet(_returnReader, writer) Then
            ' An error occurred, so pass the exception to the client (note that we pass a blank exception)
            SetException(Nothing)
        End If

        ' Output parameters are filled only once the reader is closed, so this close must come
        ' before SetOutputParameters.
        _returnReader.Close()

        SetOutputParameters(_returnCommand)

    End Sub

End Class
