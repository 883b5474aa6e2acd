Imports System.Data
Imports System.Data.Common
Imports System.IO

''' <summary>
''' Encapsulates the results of an EnterpriseDatabase.ExecuteDataTable method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteDataTableResults
    Inherits BaseResults

    ''' <summary>
    ''' Each field serves a different mode. The table feeds the XML path and the read side, the
    ''' reader and command feed streaming, and the memory stream feeds custom serialization.
    ''' </summary>
    Private _ReturnTable As DataTable
    Private _returnReader As IDataReader
    Private _returnCommand As DbCommand
    Private _returnData As MemoryStream

    Public ReadOnly Property ReturnTable As DataTable
        Get
            Return _ReturnTable
        End Get
    End Property

    Protected Overrides Sub ReadDataFromStreamCore(reader As BinaryReader, dataSourceKey As String)
        ' The mode comes from the data source key. Client and server must resolve the same
        ' mode for that key, or the bytes are misread.
        Dim serializationType = RequestProcessor.GetSerializationType(dataSourceKey)
        Select Case serializationType
            Case SerializationType.CustomDataSerialization
                _ReturnTable = CustomDataSerializer.DeserializeTable(reader)
            Case SerializationType.StreamingSerialization
                _ReturnTable = StreamingDataSerializer.DeserializeTable(reader)
            Case Else
                ' The XML payload is prefixed with its Int32 length, so the read stops exactly
                ' at the table's end.
                Dim returnDataLength As Integer = reader.ReadInt32
                Dim returnData As Byte() = reader.ReadBytes(returnDataLength)
                Using returnStream As New MemoryStream(returnData)
                    _ReturnTable = New System.Data.DataTable
                    _ReturnTable.ReadXml(returnStream)
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' Creates a new ExecuteDataTableResults from the IO stream represented by the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read from the IO stream.</param>
    ''' <remarks></remarks>
    Public Shared Shadows Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteDataTableResults
        Dim lResults As New ExecuteDataTableResults
        lResults.ReadDataFromStream(Reader, dataSourceKey)
        Return lResults
    End Function

    ''' <summary>
    ''' Sets the data table to be returned to the caller.
    ''' </summary>
    ''' <param name="Value">The data table.</param>
    ''' <remarks></remarks>
    Public Sub SetReturnTable(ByVal Value As DataTable)
        _ReturnTable = Value
    End Sub

    ''' <summary>
    ''' The reader stays open until WriteDataToStreamCore streams it. It is closed there, and
    ''' output parameters are read after that.
    ''' </summary>
    Public Sub SetReturnReaderForStreaming(reader As IDataReader, command As DbCommand)

        '' set for later streaming
        _returnReader = reader
        _returnCommand = command

    End Sub

    ''' <summary>
    ''' Buffers the whole reader into memory, then closes it, so no open reader remains once
    ''' this returns.
    ''' </summary>
    Public Sub SetReturnDataForCustomSerialization(reader As IDataReader)

        'no streaming, build memory stream

        _returnData = CustomDataSerializer.SerializeTable(reader)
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
                If StreamingDataSerializer.SerializeTable(_returnReader, writer) = False Then
                    Me.SetException(Nothing)
                End If
                ' The reader is closed before SetOutputParameters, because ADO.NET providers
                ' fill output parameters once the reader is closed.
                _returnReader.Close()
                SetOutputParameters(_returnCommand)

            Case Else
                ' default is to use XML serialization
                Using returnStream As MemoryStream = New MemoryStream
                    ' The schema is written with the data so the client's ReadXml restores the
                    ' column types.
                    Me._ReturnTable.WriteXml(returnStream, XmlWriteMode.WriteSchema)
                    Dim returnData As Byte() = returnStream.ToArray
                    writer.Write(returnData.Length)
                    writer.Write(returnData)
                End Using
        End Select

    End Sub


End Class
