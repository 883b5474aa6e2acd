Imports System.Data
Imports System.Data.Common
Imports System.IO

''' <summary>
''' Encapsulates the results of an EnterpriseDatabase.ExecuteDataSet method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteDataSetResults
    Inherits BaseResults

    ''' <summary>
    ''' Each field serves a different serialization mode. The data set feeds the XML path and
    ''' the read side, the reader and command feed streaming, and the memory stream feeds custom
    ''' serialization.
    ''' </summary>
    Private _ReturnSet As DataSet
    Private _returnReader As System.Data.IDataReader
    Private _returnCommand As DbCommand
    Private _returnData As MemoryStream


    Public ReadOnly Property ReturnSet As DataSet
        Get
            Return _ReturnSet
        End Get
    End Property

    Protected Overrides Sub ReadDataFromStreamCore(reader As BinaryReader, dataSourceKey As String)
        ' The mode comes from the data source key. Both ends must resolve the same mode for
        ' that key, or the bytes are misread.
        Dim serializationType = RequestProcessor.GetSerializationType(dataSourceKey)
        Select Case serializationType
            Case SerializationType.CustomDataSerialization
                _ReturnSet = CustomDataSerializer.DeserializeDataSet(reader)
            Case SerializationType.StreamingSerialization
                _ReturnSet = StreamingDataSerializer.DeserializeDataSet(reader)
            Case Else
                ' The XML payload is prefixed with its Int32 length, so exactly that many
                ' bytes are consumed before any later data.
                Dim returnDataLength As Integer = reader.ReadInt32
                Dim returnData As Byte() = reader.ReadBytes(returnDataLength)
                Using returnStream As New MemoryStream(returnData)
                    _ReturnSet = New System.Data.DataSet
                    _ReturnSet.ReadXml(returnStream)
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' Creates a new ExecuteDataSetResults from the IO stream represented by the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read from the IO stream.</param>
    ''' <remarks></remarks>
    Public Shared Shadows Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteDataSetResults
        Dim lResults As New ExecuteDataSetResults
        lResults.ReadDataFromStream(Reader, dataSourceKey)
        Return lResults
    End Function

    ''' <summary>
    ''' Sets the dataset to be returned to the caller.
    ''' </summary>
    ''' <param name="Value">The dataset.</param>
    ''' <remarks></remarks>
    Public Sub SetReturnSet(ByVal Value As DataSet)
        _ReturnSet = Value
    End Sub

    ''' <summary>
    ''' The reader stays open until WriteDataToStreamCore streams it. Only then is it closed and
    ''' the command's output parameters collected.
    ''' </summary>
    Public Sub SetReturnReaderForStreaming(reader As IDataReader, command As DbCommand)

        '' set for later streaming
        _returnReader = reader
        _returnCommand = command

    End Sub

    ''' <summary>
    ''' Serializes the whole reader into memory now and closes it, so the data is held until it
    ''' is written.
    ''' </summary>
    Public Sub SetReturnDataForCustomSerialization(reader As IDataReader)

        'no streaming, build m memory stream

        _returnData = CustomDataSerializer.SerializeDataSet(reader)
        reader.Close()


    End Sub

    Protected Overrides Sub WriteDataToStreamCore(writer As BinaryWriter, dataSourceKey As String)

        ' determine the appropriate serialization type
        Dim serializationType = RequestProcessor.GetSerializationType(dataSourceKey)
        Select Case serializationType

            Case SerializationType.CustomDataSerialization
                ' write the data out to the stream
                _returnData.WriteTo(writer.BaseStream)

            Case SerializationType.StreamingSerialization
                ' let the streaming helper
                If StreamingDataSerializer.SerializeDataSet(_returnReader, writer) = False Then
                    SetException(Nothing)
                End If
                ' The reader is closed before output parameters are read, because ADO.NET
                ' providers fill output parameters once the reader is closed.
                _returnReader.Close()
                SetOutputParameters(_returnCommand)

            Case Else
                ' default is to use XML serialization
                Using returnStream As MemoryStream = New MemoryStream
                    ' The schema is included so the client can rebuild the column types, not
                    ' just the values.
                    Me._ReturnSet.WriteXml(returnStream, XmlWriteMode.WriteSchema)
                    Dim returnData As Byte() = returnStream.ToArray
                    writer.Write(returnData.Length)
                    writer.Write(returnData)
                End Using

        End Select

    End Sub


End Class
