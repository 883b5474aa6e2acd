Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>
''' Provides the methods needed to serialize a data set or a single datatable without the SOAP overhead
''' This implementation is faster because it does not have to deal with SOAP minutia
''' </summary>
Public NotInheritable Class CustomDataSerializer

    ''' <summary>
    ''' Pairs a DbType tag with the target DataColumn when reading, or with the reader ordinal
    ''' when writing. Only one of the two is filled.
    ''' </summary>
    Private Class SerializingColumnInfo
        Public Column As DataColumn
        Public Index As Integer
        Public DbType As DbType

        ''' <summary>
        ''' for reading
        ''' </summary>
        Public Sub New(ByVal Column As DataColumn, ByVal DbType As DbType)
            Me.Column = Column
            Me.DbType = DbType
        End Sub
        ''' <summary>
        ''' write
        ''' </summary>
        Public Sub New(ByVal Index As Integer, ByVal DbType As DbType)
            Me.Index = Index
            Me.DbType = DbType
        End Sub
    End Class

    Private Sub New()
        '' class contains only shared methods so no instances should ever be created
    End Sub

    ''' <summary>
    ''' Maps a CLR field type to the tag written to the stream. DateTime always travels as Date,
    ''' and Char as StringFixedLength, which reads back as a String column. An unsupported type
    ''' throws after the column name has already been written, which leaves the stream partial.
    ''' </summary>
    Private Shared Function GetDbTypeFromType(ByVal t As Type) As DbType
        If t Is GetType(String) Then Return DbType.String
        If t Is GetType(Short) Then Return DbType.Int16
        If t Is GetType(Integer) Then Return DbType.Int32
        If t Is GetType(Long) Then Return DbType.Int64
        If t Is GetType(Byte()) Then Return DbType.Binary
        If t Is GetType(DateTime) Then Return DbType.Date
        If t Is GetType(DateTime) Then Return DbType.DateTime
        If t Is GetType(Boolean) Then Return DbType.Boolean
        If t Is GetType(Byte) Then Return DbType.Byte
        If t Is GetType(Char) Then Return DbType.StringFixedLength
        If t Is GetType(Decimal) Then Return DbType.Decimal
        If t Is GetType(Double) Then Return DbType.Double
        If t Is GetType(Single) Then Return DbType.Single
        If t Is GetType(SByte) Then Return DbType.SByte
        If t Is GetType(UInt16) Then Return DbType.UInt16
        If t Is GetType(UInt32) Then Return DbType.UInt32
        If t Is GetType(UInt64) Then Return DbType.UInt64
        If t Is GetType(Guid) Then Return DbType.Guid
        Throw New EnterpriseServerMessageException("The specified type '" & t.FullName & "' is not supported for DataTable serialization.")
    End Function

    ''' <summary>
    ''' Reads a field value from the stream
    ''' </summary>
    Private Shared Function ReadFieldValue(ByVal reader As BinaryReader, ByVal fieldType As DbType) As Object
        ' Every value starts with a null flag. When the flag is True, no payload bytes follow
        ' it.
        Dim isNull As Boolean = reader.ReadBoolean
        If isNull Then Return DBNull.Value
        Select Case fieldType
            Case DbType.String, DbType.StringFixedLength : Return reader.ReadString
            Case DbType.Int16 : Return reader.ReadInt16
            Case DbType.Int32 : Return reader.ReadInt32
            Case DbType.Int64 : Return reader.ReadInt64
            Case DbType.Binary : Return ReadBinaryValue(reader)
            ' Only ticks travel, so the DateTime comes back with Unspecified Kind.
            Case DbType.Date, DbType.DateTime : Return New DateTime(reader.ReadInt64)
            Case DbType.Boolean : Return reader.ReadBoolean
            Case DbType.Byte : Return reader.ReadByte
            Case DbType.Decimal : Return reader.ReadDecimal
            Case DbType.Double : Return reader.ReadDouble
            Case DbType.Single : Return reader.ReadSingle
            Case DbType.SByte : Return reader.ReadSByte
            Case DbType.UInt16 : Return reader.ReadUInt16
            Case DbType.UInt32 : Return reader.ReadUInt32
            Case DbType.UInt64 : Return reader.ReadUInt64
            ' Matches the 16 bytes written by Guid.ToByteArray.
            Case DbType.Guid : Return New Guid(reader.ReadBytes(16))
            Case Else : Throw New EnterpriseServerMessageException("The specified DbType '" & fieldType.ToString() & "' is not supported for custom serialization.")
        End Select
    End Function

    ''' <summary>
    ''' Reads a length-prefixed binary value, growing the buffer only as data actually arrives
    ''' </summary>
    Private Shared Function ReadBinaryValue(ByVal reader As BinaryReader) As Byte()
        ' Lengths up to this size are read in one call. Larger values are read in chunks, so a
        ' large length prefix does not allocate its full size before the bytes arrive. For
        ' example, 200000 reads as 81920, 81920 and 36160. If the stream ends early, the array
        ' is shorter than the prefix and no error is raised. A negative prefix makes ReadBytes
        ' throw.
        Const chunkSize As Integer = 81920
        Dim valueLength As Integer = reader.ReadInt32
        If valueLength <= chunkSize Then Return reader.ReadBytes(valueLength)
        Using buffer As New MemoryStream()
            Dim remaining As Integer = valueLength
            While remaining > 0
                Dim chunk As Byte() = reader.ReadBytes(Math.Min(remaining, chunkSize))
                If chunk.Length = 0 Then Exit While
                buffer.Write(chunk, 0, chunk.Length)
                remaining -= chunk.Length
            End While
            Return buffer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Writes a data reader result set to a data stream (current result set only - does not move forward through sets)
    ''' </summary>
    Private Shared Sub WriteCurrentResultSetToStream(ByVal bw As BinaryWriter, ByVal reader As IDataReader)
        ' Layout is the field count, then the name and Int32 DbType tag for each column, then
        ' an Int32 row count, then the rows in column order.
        bw.Write(reader.FieldCount)
        Dim cols As New List(Of SerializingColumnInfo)(reader.FieldCount)
        For i As Integer = 0 To reader.FieldCount - 1
            bw.Write(reader.GetName(i))
            Dim dt As DbType = GetDbTypeFromType(reader.GetFieldType(i))
            bw.Write(CInt(dt))
            cols.Add(New SerializingColumnInfo(i, dt))
        Next
        'save a spot for the record count since we don't know how many there are yet
        Dim countPos As Long = bw.BaseStream.Position
        bw.Write(0)
        Dim rowCount As Integer = 0
        ' Consumes the reader to the end of the current result set only.
        While reader.Read()
            rowCount += 1
            For Each col As SerializingColumnInfo In cols
                WriteFieldValue(bw, reader, col)
            Next
        End While
        Dim finalPos As Long = bw.BaseStream.Position
        'write the record count at the beginning
        bw.BaseStream.Position = countPos
        bw.Write(rowCount)
        bw.BaseStream.Position = finalPos
    End Sub

    ''' <summary>
    ''' writes a field value to the stream
    ''' </summary>
    Private Shared Sub WriteFieldValue(ByVal writer As BinaryWriter, ByVal reader As IDataReader, ByVal col As SerializingColumnInfo)
        Dim val As Object = reader.GetValue(col.Index)

        If val Is Nothing OrElse val Is DBNull.Value Then
            writer.Write(True) 'is the value null
            Return
        End If

        writer.Write(False) 'is the value null (false)
        Select Case col.DbType
            Case DbType.String, DbType.StringFixedLength : writer.Write(CStr(val))
            Case DbType.Int16 : writer.Write(CShort(val))
            Case DbType.Int32 : writer.Write(CInt(val))
            Case DbType.Int64 : writer.Write(CLng(val))
            ' An Int32 length prefix comes before the bytes, as ReadBinaryValue expects.
            Case DbType.Binary : writer.Write(DirectCast(val, Byte()).Length) : writer.Write(DirectCast(val, Byte()))
            Case DbType.Date, DbType.DateTime : writer.Write(CDate(val).Ticks)
            Case DbType.Boolean : writer.Write(CBool(val))
            Case DbType.Byte : writer.Write(CByte(val))
            Case DbType.Decimal : writer.Write(CDec(val))
            Case DbType.Double : writer.Write(CDbl(val))
            Case DbType.Single : writer.Write(CSng(val))
            Case DbType.SByte : writer.Write(CSByte(val))
            Case DbType.UInt16 : writer.Write(CUShort(val))
            Case DbType.UInt32 : writer.Write(CUInt(val))
            Case DbType.UInt64 : writer.Write(CULng(val))
            Case DbType.Guid : writer.Write(CType(val, Guid).ToByteArray())
        End Select
    End Sub

    ''' <summary>
    ''' Returns a system.type for the corresponding dbtype
    ''' </summary>
    Private Shared Function GetTypeFromDbType(ByVal fieldType As DbType) As Type
        ' Decides the column types of the rebuilt DataTable, which can differ from the types
        ' on the writing side.
        Select Case fieldType
            Case DbType.String, DbType.StringFixedLength : Return GetType(String)
            Case DbType.Int16 : Return GetType(Short)
            Case DbType.Int32 : Return GetType(Integer)
            Case DbType.Int64 : Return GetType(Long)
            Case DbType.Binary : Return GetType(Byte())
            Case DbType.Date, DbType.DateTime : Return GetType(DateTime)
            Case DbType.Boolean : Return GetType(Boolean)
            Case DbType.Byte : Return GetType(Byte)
            Case DbType.Decimal : Return GetType(Decimal)
            Case DbType.Double : Return GetType(Double)
            Case DbType.Single : Return GetType(Single)
            Case DbType.SByte : Return GetType(Short)
            Case DbType.UInt16 : Return GetType(UInt16)
            Case DbType.UInt32 : Return GetType(UInt32)
            Case DbType.UInt64 : Return GetType(UInt64)
            Case DbType.Guid : Return GetType(Guid)
            Case Else : Throw New EnterpriseServerMessageException("The specified DbType '" & fieldType.ToString() & "' is not supported for custom serialization.")
        End Select
    End Function

    ''' <summary>
    ''' deserializes a dataset from custom formatted stream
    ''' </summary>
    Public Shared Function DeserializeDataSet(ByVal stream As Stream) As DataSet
        ' Disposing the BinaryReader also closes the stream that was passed in.
        Using reader As New BinaryReader(stream)
            Return CustomDataSerializer.DeserializeDataSet(reader)
        End Using
    End Function

    ''' <summary>
    ''' deserializes a dataset from custom formatted binary reader (data stream)
    ''' </summary>
    Public Shared Function DeserializeDataSet(ByVal reader As BinaryReader) As DataSet
        ' A table count of zero yields an empty DataSet.
        Dim tableCount As Integer = reader.ReadInt32
        Dim retSet As New DataSet
        For i As Integer = 0 To tableCount - 1
            retSet.Tables.Add(DeserializeTable(reader))
        Next
        Return retSet
    End Function

    ''' <summary>
    ''' deserializes a datatable from custom formatted stream
    ''' </summary>
    Public Shared Function DeserializeTable(ByVal stream As Stream) As DataTable
        Using reader As New BinaryReader(stream)
            Return CustomDataSerializer.DeserializeTable(reader)
        End Using
    End Function

    ''' <summary>
    ''' deserializes a datatable from custom formatted binary reader (datastream)
    ''' </summary>
    Public Shared Function DeserializeTable(ByVal reader As BinaryReader) As DataTable
        Dim retTable As New DataTable
        Dim colCount As Integer = reader.ReadInt32
        Dim cols As New List(Of SerializingColumnInfo)()
        For i As Integer = 0 To colCount - 1
            Dim colName As String = reader.ReadString
            Dim orgColName As String = colName
            Dim colNum As Integer = 1
            ' Duplicate names get the first free numeric suffix. For example, Id, Id1, Id
            ' becomes Id, Id1, Id2.
            Do While retTable.Columns.Contains(colName)
                colName = orgColName & colNum.ToString
                colNum += 1
            Loop
            Dim dt As DbType = CType(reader.ReadInt32, DbType)
            Dim col As New DataColumn(colName, GetTypeFromDbType(dt))
            cols.Add(New SerializingColumnInfo(col, dt))
            retTable.Columns.Add(col)
        Next
        Dim recCount As Integer = reader.ReadInt32
        ' Rows with no columns consume no bytes, so the row count could not be checked against
        ' the data.
        If cols.Count = 0 AndAlso recCount > 0 Then
            Throw New EnterpriseServerMessageException("The serialized table contains rows but no columns.")
        End If
        ' Suspends constraint checking and index upkeep while rows are added in bulk.
        retTable.BeginLoadData()
        For i As Integer = 0 To recCount - 1
            Dim dr As DataRow = retTable.NewRow
            For Each col As SerializingColumnInfo In cols
                dr(col.Column) = ReadFieldValue(reader, col.DbType)
            Next
            retTable.Rows.Add(dr)
        Next
        retTable.EndLoadData()
        Return retTable
    End Function

    ''' <summary>
    ''' sets up for serialization of a data set from a datareader result (returns stream)
    ''' </summary>
    Public Shared Function SerializeDataSet(ByVal reader As IDataReader) As MemoryStream
        Dim ms As New MemoryStream()
        ' The writer is left undisposed because disposing it would close the returned stream.
        Dim bw As New BinaryWriter(ms)
        'save a spot for the number of tables
        Dim tableCountPos As Long = ms.Position
        bw.Write(0)
        Dim tables As Integer
        ' At least one table is always written, even when the reader has no fields. Every
        ' result set counts, including empty ones.
        Do
            tables += 1
            WriteCurrentResultSetToStream(bw, reader)
        Loop While reader.NextResult()
        'write the table count to the start of the stream
        ms.Position = tableCountPos
        ' The returned stream's position is just after the table count, so callers must rewind
        ' before reading.
        bw.Write(tables)
        Return ms
    End Function

    ''' <summary>
    ''' sets up for serialization of a data table from a datareader result (returns stream)
    ''' </summary>
    Public Shared Function SerializeTable(ByVal reader As IDataReader) As MemoryStream
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        ' Writes one result set with no table count, and leaves the position at the end.
        WriteCurrentResultSetToStream(bw, reader)
        Return ms
    End Function

End Class
