''' <summary>
''' Holds a command descriptor and a remote data source key for a streaming reader request. It adds
''' no state of its own, so reading from and writing to the stream both defer to BaseParams.
''' </summary>
Public Class ExecuteStreamingReaderParams
    Inherits BaseParams

	'/// <summary>Creates a new instance of this class.</summary>
	Private Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSourceKey As String)
		MyBase.New(Command, RemoteDataSourceKey)
	End Sub

#Region " Custom Serialization Members "

	Protected Overrides Sub ReadDataFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String)
		MyBase.ReadDataFromStream(Reader, dataSourceKey)
	End Sub

	''' <summary>
	''' Uses the private parameterless constructor, then fills the instance from the stream, which
	''' must be positioned where WriteDataToStream began writing.
	''' </summary>
	Public Shared Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteStreamingReaderParams
		Dim NewObject As New ExecuteStreamingReaderParams()
		NewObject.ReadDataFromStream(Reader, dataSourceKey)
		Return NewObject
	End Function

	Public Overrides Sub WriteDataToStream(ByVal Writer As System.IO.BinaryWriter, ByVal dataSourceKey As String)
		MyBase.WriteDataToStream(Writer, dataSourceKey)
	End Sub

#End Region

End Class
