Imports System.Collections.Generic

''' <summary>
''' Reads rows lazily from the streaming wire format. Each result set has a column header, and each
''' row is preceded by a True flag; a False flag ends the set. NextResultSet must be called once
''' before the first Read, because it loads the column names and types that Read depends on.
''' </summary>
Public Class ExecuteStreamingReaderReader
    Implements IExecuteStreamingReaderReader

    Private _reader As System.IO.BinaryReader
	Private _isFirstRead As Boolean = True
    Private _columnTypes() As System.Data.DbType
    Private _columnNames As Dictionary(Of String, Integer)
    Private _currentRecord() As Object
	Private _columnCount As Integer

    Public Sub New(ByVal reader As System.IO.BinaryReader)
        Me._reader = reader
    End Sub

    ''' <summary>
    ''' Valid only after Read has returned True. Names must match exactly as sent, and an unknown
    ''' name surfaces as an EnterpriseDataSourceException rather than KeyNotFoundException.
    ''' </summary>
    Public Function GetValue(Of T)(ByVal fieldName As String) As T

		Try
            ' Get the value from the record based on the ordinal
            Return CType(_currentRecord(_columnNames.Item(fieldName)), T)

		Catch ex As KeyNotFoundException
			Throw New EnterpriseDataSourceException("Column '" & fieldName & "' not found in result set.", ex)
		End Try
	End Function

    ''' <summary>
    ''' Every field starts with a null flag. When it is True, no value bytes follow, so the next
    ''' field's flag comes right after.
    ''' </summary>
    Private Function ReadFieldValue(ByVal dbType As DbType) As Object

        ' Check to see if the field was DBNull
        If _reader.ReadBoolean() Then
            ' Return a null reference
            Return Nothing
        End If

        ' The cases must mirror the writer's order and sizes for each DbType, otherwise every
        ' later field in the stream is misread.
        Select Case dbType

            Case DbType.String, DbType.StringFixedLength
                Return _reader.ReadString()

            Case DbType.Int16
                Return _reader.ReadInt16()

            Case DbType.Int32
                Return _reader.ReadInt32()

            Case DbType.Int64
                Return _reader.ReadInt64()

            Case DbType.Binary
                Return ReadByteArray(_reader.ReadInt32())

            ' The value is a raw tick count, so the result has DateTimeKind.Unspecified whatever
            ' kind was written.
            Case DbType.DateTime, DbType.Date
                Return New DateTime(_reader.ReadInt64())

            Case DbType.Boolean
                Return _reader.ReadBoolean()

            Case DbType.Byte
                Return _reader.ReadByte()

            Case DbType.Decimal
                Return _reader.ReadDecimal()

            Case DbType.Double
                Return _reader.ReadDouble()

            Case DbType.Single
                Return _reader.ReadSingle()

            Case DbType.SByte
                Return _reader.ReadSByte()

            Case DbType.UInt16
                Return _reader.ReadUInt16()

            Case DbType.UInt32
                Return _reader.ReadUInt32()

            Case DbType.UInt64
                Return _reader.ReadUInt64()

            Case DbType.Guid
                ' A Guid always occupies exactly its raw 16 bytes, with no length prefix.
                Return New Guid(_reader.ReadBytes(16))

            Case Else
                Throw New EnterpriseServerMessageException("The specified DbType '" & dbType.ToString() & "' is not supported for custom serialization.")

        End Select

    End Function

    ''' <summary>
    ''' A declared length never allocates its full size up front. If the stream ends early, the loop
    ''' stops on an empty chunk and returns a shorter array. For example, 200000 declared with 90000
    ''' present yields chunks of 81920 and 8080, then 90000 bytes.
    ''' </summary>
    Private Function ReadByteArray(ByVal length As Integer) As Byte()
        If length < 0 Then
            Throw New EnterpriseServerMessageException("The streamed data contains an invalid binary field length.")
        End If

        ' Read the bytes in chunks so the buffer only grows as far as the data actually present
        Using buffer As New System.IO.MemoryStream()
            Dim remaining As Integer = length
            While remaining > 0
                Dim chunk() As Byte = _reader.ReadBytes(Math.Min(remaining, 81920))
                If chunk.Length = 0 Then
                    Exit While
                End If
                buffer.Write(chunk, 0, chunk.Length)
                remaining -= chunk.Length
            End While
            Return buffer.ToArray()
        End Using
    End Function

    Public Function Read() As Boolean Implements IExecuteStreamingReaderReader.Read

        If Not _reader.ReadBoolean() Then
            ' If there are no more records, return false
            Return False
        End If

        Dim i As Integer

        For i = 0 To _columnCount - 1
            _currentRecord(i) = ReadFieldValue(_columnTypes(i))
        Next

        Return True

    End Function

    Public Function NextResultSet() As Boolean

		' Only boundaries after the first set carry an error flag, followed by a flag saying
		' whether another set follows. The very first header comes with neither.
		If Not _isFirstRead Then

            If _reader.ReadBoolean() Then
                ' An error occurred, so throw an exception
                Throw New EnterpriseDataSourceException("An error occurred while streaming the data to the client.", Helpers.DeserializeException(_reader))
            End If

            ' Check to see if another result set or record follows this one
            If Not _reader.ReadBoolean() Then
                ' The last set is followed by an error flag, True when NextResult failed
                If _reader.ReadBoolean() Then
                    Throw New EnterpriseDataSourceException("An error occurred while streaming the data to the client.", Helpers.DeserializeException(_reader))
                End If
                Return False
            End If
		Else
			' The first read sets the isFirstRead to false so we don't need to check for errors
			_isFirstRead = False
        End If

        ' Read the column information
        Dim columnCount As Integer = _reader.ReadInt32()
        If columnCount < 0 Then
            Throw New EnterpriseServerMessageException("The streamed data contains an invalid column count.")
        End If
        _columnNames = New Dictionary(Of String, Integer)()
        Dim columnTypes As New List(Of System.Data.DbType)()

        Dim i As Integer

        For i = 0 To columnCount - 1
            ' Duplicate column names make Add throw ArgumentException, so a result set with
            ' repeated names cannot be opened.
            _columnNames.Add(_reader.ReadString(), i)
            columnTypes.Add(CType(_reader.ReadInt32(), System.Data.DbType))
        Next

        _columnCount = columnCount
        _columnTypes = columnTypes.ToArray()
        ' A column count of zero gives an empty record, and Read then consumes only the row flags.
        ReDim _currentRecord(_columnCount - 1)

        Return True

    End Function

#Region " IDisposable Implementation "

    Public Event Disposed As EventHandler Implements IExecuteStreamingReaderReader.Disposed

    ''' <summary>
    ''' Raises Disposed at most once. The BinaryReader passed to the constructor is not closed here.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not _isDisposed Then
            ' If this is a call to Dispose,
            ' dispose all managed resources.
            If disposing Then
                ' Release managed resources
                RaiseEvent Disposed(Me, EventArgs.Empty)
            End If
        End If
        _isDisposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IExecuteStreamingReaderReader.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
	End Sub

#End Region

	' Disposed
	Private _isDisposed As Boolean
End Class
