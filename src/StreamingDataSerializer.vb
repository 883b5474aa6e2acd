Imports System.IO

''' <summary>
''' Writes IDataReader result sets to a BinaryWriter and rebuilds them as DataTable and DataSet.
''' Each table is laid out as an Int32 column count, then a name and an Int32 DbType per column.
''' Each row follows as a True flag and its fields, a False flag comes after the last row, and then
''' an error flag that is True only when a serialized exception follows. Writer and reader must stay
''' in step on every field.
''' </summary>
Public Class StreamingDataSerializer

#Region "Private Nested Class"

    Private Class SerializingColumnInfo
        Public Column As DataColumn
        Public Index As Integer
        Public DbType As DbType

        Public Sub New(ByVal index As Integer, ByVal dbType As DbType)
            Me.Index = index
            Me.DbType = dbType
        End Sub

        Public Sub New(ByVal column As DataColumn, ByVal dbType As DbType)
            Me.Column = column
            Me.DbType = dbType
        End Sub
    End Class
#End Region

#Region "Private Functions"
    Private Sub New()
        ' nothing to construct.
    End Sub

    ''' <summary>
    ''' Unsupported column types throw here while the column header is being written, so that
    ''' exception leaves the method instead of being embedded in the stream.
    ''' </summary>
    Private Shared Function GetDbTypeFromType(ByVal t As Type) As DbType
        If t Is GetType(String) Then
            Return DbType.String
        ElseIf t Is GetType(Int16) Then
            Return DbType.Int16
        ElseIf t Is GetType(Int32) Then
            Return DbType.Int32
        ElseIf t Is GetType(Int64) Then
            Return DbType.Int64
        ElseIf t Is GetType(Byte()) Then
            Return DbType.Binary
        ElseIf t Is GetType(Date) Then
            Return DbType.Date
        ElseIf t Is GetType(DateTime) Then
            Return DbType.DateTime
        ElseIf t Is GetType(Boolean) Then
            Return DbType.Boolean
        ElseIf t Is GetType(Byte) Then
            Return DbType.Byte
        ElseIf t Is GetType(Char) Then
            Return DbType.StringFixedLength
        ElseIf t Is GetType(Decimal) Then
            Return DbType.Decimal
        ElseIf t Is GetType(Double) Then
            Return DbType.Double
        ElseIf t Is GetType(Single) Then
            Return DbType.Single
        ElseIf t Is GetType(SByte) Then
            Return DbType.SByte
        ElseIf t Is GetType(UInt16) Then
            Return DbType.UInt16
        ElseIf t Is GetType(UInt32) Then
            Return DbType.UInt32
        ElseIf t Is GetType(UInt64) Then
            Return DbType.UInt64
        ElseIf t Is GetType(Guid) Then
            Return DbType.Guid
        Else
            Throw New EnterpriseServerMessageException("The specified type '" & t.FullName & "' is not supported for DataTable serialization.")
        End If
    End Function
    ''' <summary>
    ''' Char columns are sent as StringFixedLength and so come back as String columns.
    ''' </summary>
    Private Shared Function GetTypeFromDbType(ByVal dbType As DbType) As Type
        Select Case dbType
            Case DbType.String, DbType.StringFixedLength
                Return GetType(String)
            Case DbType.Int16
                Return GetType(Int16)
            Case DbType.Int32
                Return GetType(Int32)
            Case DbType.Int64
                Return GetType(Int64)
            Case DbType.Binary
                Return GetType(Byte())
            Case DbType.Date, DbType.DateTime
                Return GetType(DateTime)
            Case DbType.Boolean
                Return GetType(Boolean)
            Case DbType.Byte
                Return GetType(Byte)
            Case DbType.Decimal
                Return GetType(Decimal)
            Case DbType.Double
                Return GetType(Double)
            Case DbType.Single
                Return GetType(Single)
            Case DbType.SByte
                Return GetType(Int16)
            Case DbType.UInt16
                Return GetType(UInt16)
            Case DbType.UInt32
                Return GetType(UInt32)
            Case DbType.UInt64
                Return GetType(UInt64)
            Case DbType.Guid
                Return GetType(Guid)
            Case Else
                Throw New EnterpriseServerMessageException("The specified DbType '" & dbType.ToString() & "' is not supported for custom serialization.")
        End Select
    End Function

    Private Shared Function ReadFieldValue(ByVal reader As BinaryReader, ByVal dbType As DbType) As Object
        ' first byte is a dbnull identifier.
        ' if it is dbnul return dbnull.Value
        ' otherwise, pull the rest per the dbtype.
        If reader.ReadBoolean() Then
            Return DBNull.Value
        Else
            Select Case dbType
                Case DbType.String, DbType.StringFixedLength
                    Return reader.ReadString
                Case DbType.Int16
                    Return reader.ReadInt16
                Case DbType.Int32
                    Return reader.ReadInt32
                Case DbType.Int64
                    Return reader.ReadInt64
                Case DbType.Binary
                    Return ReadByteArray(reader, reader.ReadInt32)
                Case DbType.Date, DbType.DateTime
                    ' Only ticks are sent, so DateTimeKind is not kept and the values come back as
                    ' Unspecified.
                    Return New DateTime(reader.ReadInt64)
                Case DbType.Boolean
                    Return reader.ReadBoolean
                Case DbType.Byte
                    Return reader.ReadByte
                Case DbType.Decimal
                    Return reader.ReadDecimal
                Case DbType.Double
                    Return reader.ReadDouble
                Case DbType.Single
                    Return reader.ReadSingle
                Case DbType.SByte
                    Return reader.ReadSByte
                Case DbType.UInt16
                    Return reader.ReadUInt16
                Case DbType.UInt32
                    Return reader.ReadUInt32
                Case DbType.UInt64
                    Return reader.ReadUInt64
                Case DbType.Guid
                    ' These are the sixteen bytes produced by Guid.ToByteArray on the writing
                    ' side.
                    Return New Guid(reader.ReadBytes(16))
                Case Else
                    Throw New EnterpriseServerMessageException("The specified DbType '" & dbType.ToString() & "' is not supported for custom serialization.")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Reads in pieces of at most 81920 bytes, so a large claimed length is not allocated up front.
    ''' A length of 200000 is read as 81920, 81920 and 36160. If the stream ends early the loop
    ''' stops and the shorter array is returned.
    ''' </summary>
    Private Shared Function ReadByteArray(ByVal reader As BinaryReader, ByVal length As Integer) As Byte()
        If length < 0 Then
            Throw New EnterpriseServerMessageException("The streamed binary field length '" & length.ToString() & "' is not valid.")
        End If
        Using ms As New MemoryStream()
            Dim remaining As Integer = length
            Do While remaining > 0
                Dim chunk() As Byte = reader.ReadBytes(Math.Min(remaining, 81920))
                If chunk.Length = 0 Then
                    Exit Do
                End If
                ms.Write(chunk, 0, chunk.Length)
                remaining -= chunk.Length
            Loop
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Returns False when a read exception was embedded in place of the remaining rows. The stream
    ''' is still laid out so that DeserializeTable finds the exception and rethrows it.
    ''' </summary>
    Private Shared Function WriteCurrentResultSetToStream(ByVal bw As BinaryWriter, ByVal reader As IDataReader) As Boolean
        ' write the column information.
        bw.Write(reader.FieldCount)
        Dim cols As New System.Collections.Generic.List(Of SerializingColumnInfo)(reader.FieldCount)
        Dim idx As Integer
        For idx = 0 To reader.FieldCount - 1
            bw.Write(reader.GetName(idx))
            Dim fldDbType As DbType = GetDbTypeFromType(reader.GetFieldType(idx))
            bw.Write(CInt(fldDbType))
            cols.Add(New SerializingColumnInfo(idx, fldDbType))
        Next

        ' We have to read twice here so we can catch errors.
        ' Sql Express is not generating partial row errors
        ' instead it is just erroring right off the top
        ' of the function, excaping the loop.
        Dim readSuccessful As Boolean
        Try
            readSuccessful = reader.Read()
        Catch ex As Exception
            ' push the exception.
            ' It will undergo translation to a dataserviceexception
            ' when deserialized.
            bw.Write(False)
            ' The False ends the row loop on the reading side and the True is the error flag. This
            ' order must match DeserializeTable.
            bw.Write(True)
            Helpers.SerializeException(bw, ex)
            ' return false,
            ' this indicates that we had to pass along an exception.
            Return False
        End Try

        ' start writing the data.
        Do
            ' flag telling the reader there are rows to be read.
            bw.Write(readSuccessful)
            ' if read was successful, write the data.
            If readSuccessful Then
                Dim col As SerializingColumnInfo
                For Each col In cols
                    ' write each column.
                    WriteFieldValue(bw, reader, col)
                Next
                ' read again.
                ' we have to read twice here so we can catch errors.
                ' Sql Express is not generating partial row errors
                ' instead it is just erroring.
                Try
                    readSuccessful = reader.Read()
                Catch ex As Exception
                    ' push the exception.
                    ' It will undergo translation to a dataserviceexception
                    ' when deserialized.
                    bw.Write(False)
                    ' These are the same two flags as above. Rows already written stay in the
                    ' stream and are read past before the error is thrown.
                    bw.Write(True)
                    Helpers.SerializeException(bw, ex)
                    ' return false,
                    ' this indicates that we had to pass along an exception.
                    Return False
                End Try

            Else
                'data complete, exit.
                Exit Do
            End If
        Loop

        ' we succeeded.
        bw.Write(False)


        ' The False just written is the error flag. It follows the False that ended the rows
        ' inside the loop.
        Return True
    End Function

    ''' <summary>
    ''' A True flag alone stands for DBNull or Nothing. Otherwise a False flag comes first, then the
    ''' value. Binary values are prefixed with their Int32 length, dates are written as Int64 ticks
    ''' and Guids as 16 bytes.
    ''' </summary>
    Private Shared Sub WriteFieldValue(ByVal writer As BinaryWriter, ByVal reader As IDataReader, ByVal col As SerializingColumnInfo)
        ' get field data.
        Dim fieldValue As Object = reader.GetValue(col.Index)
        ' check for dbnull.value
        If fieldValue Is Nothing OrElse fieldValue Is DBNull.Value Then
            writer.Write(True)
        Else
            ' write null flag (false)
            writer.Write(False)
            ' write the data per the type.
            Select Case col.DbType
                Case DbType.String, DbType.StringFixedLength
                    writer.Write(CStr(fieldValue))
                Case DbType.Int16
                    writer.Write(CShort(fieldValue))
                Case DbType.Int32
                    writer.Write(CInt(fieldValue))
                Case DbType.Int64
                    writer.Write(CLng(fieldValue))
                Case DbType.Binary
                    Dim bytes() As Byte = CType(fieldValue, Byte())
                    writer.Write(bytes.Length)
                    writer.Write(bytes)
                Case DbType.Date, DbType.DateTime
                    writer.Write(CDate(fieldValue).Ticks)
                Case DbType.Boolean
                    writer.Write(CBool(fieldValue))
                Case DbType.Byte
                    writer.Write(CByte(fieldValue))
                Case DbType.Decimal
                    writer.Write(CDec(fieldValue))
                Case DbType.Double
                    writer.Write(CDbl(fieldValue))
                Case DbType.Single
                    writer.Write(CSng(fieldValue))
                Case DbType.SByte
                    writer.Write(CSByte(fieldValue))
                Case DbType.UInt16
                    writer.Write(CUShort(fieldValue))
                Case DbType.UInt32
                    writer.Write(CUInt(fieldValue))
                Case DbType.UInt64
                    writer.Write(CULng(fieldValue))
                Case DbType.Guid
                    writer.Write(CType(fieldValue, Guid).ToByteArray)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Disposing the BinaryReader also closes the given stream.
    ''' </summary>
    Public Shared Function DeserializeDataSet(ByVal stream As Stream) As DataSet
        ' create the reader.
        Using br As New BinaryReader(stream)
            Return DeserializeDataSet(br)
        End Using
    End Function

    ''' <summary>
    ''' After each table a flag says whether another table follows, and after the last table an
    ''' error flag follows. An error inside a table is thrown by DeserializeTable before these flags
    ''' are read.
    ''' </summary>
    Public Shared Function DeserializeDataSet(ByVal reader As BinaryReader) As DataSet
        Dim ds As New DataSet
        Do
            ds.Tables.Add(DeserializeTable(reader))
        Loop While reader.ReadBoolean()
        ' now we have to test for an error.
        If reader.ReadBoolean() Then
            Throw New EnterpriseDataSourceException("An error occurred while streaming the data to the client.", Helpers.DeserializeException(reader))
        End If
        ' the dataset has been loaded.
        Return ds
    End Function

    Public Shared Function DeserializeTable(ByVal stream As Stream) As DataTable
        ' wrap a reader around the stream,
        ' then pass it down.
        Using br As New BinaryReader(stream)
            Return DeserializeTable(br)
        End Using
    End Function

    Public Shared Function DeserializeTable(ByVal reader As BinaryReader) As DataTable

        ' the stream is completely controlled by the serializer.
        ' no need to monitor closure.

        ' create a table to populate.
        Dim dt As New DataTable
        Dim numCols As Integer = reader.ReadInt32
        ' A column count of zero still reads the row and error flags that follow.
        If numCols < 0 Then
            Throw New EnterpriseServerMessageException("The streamed column count '" & numCols.ToString() & "' is not valid.")
        End If
        Dim cols As New System.Collections.Generic.List(Of SerializingColumnInfo)()

        Dim colName As String, tempColName As String
        Dim dbType As DbType
        Dim col As DataColumn
        Dim uniqNum As Integer
        Dim row As DataRow

        ' Duplicate names get a numeric suffix until they are unique, so Id, Id, Id become Id,
        ' Id1, Id2. With Id1, Id, Id the third column becomes Id2, because Id1 is already taken.
        For idx As Integer = 0 To numCols - 1
            colName = reader.ReadString
            tempColName = colName
            uniqNum = 1
            Do
                If Not dt.Columns.Contains(colName) Then
                    Exit Do
                Else
                    colName = tempColName & uniqNum.ToString
                    uniqNum += 1
                End If
            Loop
            dbType = CType(reader.ReadInt32, DbType)
            col = New DataColumn(colName, GetTypeFromDbType(dbType))
            cols.Add(New SerializingColumnInfo(col, dbType))
            dt.Columns.Add(col)
        Next

        ' Notifications, index maintenance and constraints stay suspended until EndLoadData, which
        ' runs only after the error flag has been checked.
        dt.BeginLoadData()
        ' we are now ready to read data.
        ' before we read a row value, we get a bool telling us
        ' if there is a new row to read.
        ' if it is false, then the serializer wrote a False
        ' to the stream and we are done loading.
        ' each field value is handled by the reader function.

        Do While reader.ReadBoolean

            row = dt.NewRow
            For Each colInfo As SerializingColumnInfo In cols
                ' Fields are read in the same column order the writer used, so one mismatched type
                ' shifts every later value in the stream.
                row(colInfo.Column) = ReadFieldValue(reader, colInfo.DbType)
            Next
            dt.Rows.Add(row)
        Loop

        ' we have to check for an error here after the rows are read.
        If reader.ReadBoolean() Then
            ' there is an exception embedded in the stream.
            Throw New EnterpriseDataSourceException("An error occurred while streaming the data to the client.", Helpers.DeserializeException(reader))
        End If
        dt.EndLoadData()
        ' finished.
        ' now we are ready to send the datatable back to the client.
        Return dt
    End Function

    ''' <summary>
    ''' Each table is written by WriteCurrentResultSetToStream and followed by a flag saying whether
    ''' another table follows. A False error flag comes after the last table. Returns False when an
    ''' exception was embedded instead.
    ''' </summary>
    Public Shared Function SerializeDataSet(ByVal reader As IDataReader, ByVal writer As BinaryWriter) As Boolean
        ' 1 - write the current result set to the stream.
        ' 1a - attempt a NextResult(), write a boolean
        ' depending on the value.
        ' 1b - If the Result was true (there is another data set) iterate the cycle.
        ' 1c - if the result was false (no more data) exit the cycle.
        ' 1d - embedd an error message in the stream if one should occur.
        Dim readResultSuccessful As Boolean = True
        Do
            ' read the data into the writer.
            If readResultSuccessful AndAlso Not WriteCurrentResultSetToStream(writer, reader) Then
                ' We had to push the whole exception here.
                ' Get out of this function post-haste.
                Return False
            End If
            ' we were able to write a whole result set in the stream.
            ' lets see if there is another one.
            ' if that happens to throw an exception, we will simply embedd it in the stream.
            Try
                readResultSuccessful = reader.NextResult()
            Catch ex As Exception
                ' The False tells the client that no more tables follow, and the True is the error
                ' flag. This matches what DeserializeDataSet reads next.
                writer.Write(False)
                writer.Write(True)
                Helpers.SerializeException(writer, ex)
                Return False
            End Try
            ' tell the client whether it can go round again.
            writer.Write(readResultSuccessful)
        Loop While readResultSuccessful

        ' we are finished writing the data to the stream.
        writer.Write(False)
        ' we made it through without error.
        Return True
    End Function

    ''' <summary>
    ''' Writes only the current result set with no more-tables flag, so the output pairs with
    ''' DeserializeTable and not with DeserializeDataSet.
    ''' </summary>
    Public Shared Function SerializeTable(ByVal reader As IDataReader, ByVal writer As BinaryWriter) As Boolean
        ' this is pretty straightforward.
        Return WriteCurrentResultSetToStream(writer, reader)
    End Function
#End Region

End Class
