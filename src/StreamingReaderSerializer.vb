' Turns the result sets of an IDataReader into a compact binary stream and holds the matching
' per-value decoder. Columns are typed once from the reader's field types into DbType codes kept
' in SerializingColumnInfo. Those codes steer both WriteFieldValue and ReadFieldValue, so the two
' Select blocks must stay in step. SerializeData loops over result sets, calling
' WriteCurrentResultSetToStream for each, while SerializeResultSet writes only the current one. A
' failed row read or NextResult is written into the stream as a serialized exception rather than
' thrown to the caller.
Imports System.IO
Imports System.Data
Imports VelmeNex.StrataFrame.Data

Public Class StreamingReaderSerializer

    ''' <summary>
    ''' Pairs a column ordinal with the DbType chosen for it, so each row is written without looking
    ''' up field types again.
    ''' </summary>
    Friend Class SerializingColumnInfo
        Public Index As Integer
        Public DbType As DbType

        Public Sub New(index As Integer, dbType As DbType)
            Me.Index = index
            Me.DbType = dbType
        End Sub
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Maps a CLR field type to the DbType code written in the column header. The match is exact,
    ''' so any type not listed, such as TimeSpan, throws. Char becomes StringFixedLength and is then
    ''' written as a string, and DateTime becomes Date.
    ''' </summary>
    Private Function GetDbTypeFromType(t As Type) As DbType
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
        ElseIf t Is GetType(DateTime) Then
            Return DbType.Date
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
    ''' Gives the CLR type for a DbType code. StringFixedLength folds to String, and Date and
    ''' DateTime both give DateTime.
    ''' </summary>
    Private Function GetTypeFromDbType(dbType As DbType) As Type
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
                Throw New EnterpriseServerMessageException("The specified DbType '" & [dbType].ToString() & "' is not supported for custom serialization.")
        End Select
    End Function

    ''' <summary>
    ''' Reads one value in the layout WriteFieldValue writes: a Boolean null flag, then, when it is
    ''' False, the value in the form fixed by the column's DbType. A null flag of True returns
    ''' DBNull.Value and consumes no further bytes.
    ''' </summary>
    Private Function ReadFieldValue(reader As BinaryReader, dbType As DbType) As Object
        Dim isNull As Boolean = reader.ReadBoolean()
        If isNull Then
            Return DBNull.Value
        End If

        Select Case dbType
            Case DbType.String, DbType.StringFixedLength
                Return reader.ReadString()

            Case DbType.Int16
                Return reader.ReadInt16()

            Case DbType.Int32
                Return reader.ReadInt32()

            Case DbType.Int64
                Return reader.ReadInt64()

            Case DbType.Binary
                ' Binary values carry an Int32 length prefix, so a 3-byte array takes 4 length
                ' bytes plus the 3 data bytes.
                Return reader.ReadBytes(reader.ReadInt32())

            Case DbType.Date, DbType.DateTime
                ' Only the ticks are stored, so the rebuilt DateTime has Unspecified kind.
                Return New DateTime(reader.ReadInt64())

            Case DbType.Boolean
                Return reader.ReadBoolean()

            Case DbType.Byte
                Return reader.ReadByte()

            Case DbType.Decimal
                Return reader.ReadDecimal()

            Case DbType.Double
                Return reader.ReadDouble()

            Case DbType.Single
                Return reader.ReadSingle()

            Case DbType.SByte
                Return reader.ReadSByte()

            Case DbType.UInt16
                Return reader.ReadUInt16()

            Case DbType.UInt32
                Return reader.ReadUInt32()

            Case DbType.UInt64
                Return reader.ReadUInt64()

            Case DbType.Guid
                ' Guid is read as the 16 bytes produced by Guid.ToByteArray on the writing side.
                Return New Guid(reader.ReadBytes(16))

            Case Else
                Throw New EnterpriseServerMessageException("The specified DbType '" & [dbType].ToString() & "' is not supported for custom serialization.")
        End Select
    End Function

    ''' <summary>
    ''' Writes one result set: the Int32 column count, then each column's name and Int32 DbType
    ''' code. Each row is preceded by a True flag, a False flag follows the last row, and a Boolean
    ''' error flag ends the set. An error flag of False means the set ended normally, and the
    ''' function returns True. For example, two columns and one row give count 2, two name/type
    ''' pairs, True, the row's values, False, False.
    ''' </summary>
    Private Function WriteCurrentResultSetToStream(bw As BinaryWriter, reader As IDataReader) As Boolean
        bw.Write(reader.FieldCount)

        Dim columns = New List(Of SerializingColumnInfo)(reader.FieldCount)
        For i As Integer = 0 To reader.FieldCount - 1
            bw.Write(reader.GetName(i))

            ' An unsupported column type throws here, after earlier column headers may already be
            ' on the stream.
            Dim dbType = GetDbTypeFromType(reader.GetFieldType(i))
            bw.Write(CInt(dbType))

            columns.Add(New SerializingColumnInfo(i, dbType))
        Next

        Dim readSuccessful As Boolean
        ' The first Read is guarded so that a failure before any row still ends the set in the
        ' usual shape: False for no more rows, True for the error flag, then the exception.
        Try
            readSuccessful = reader.Read()
        Catch ex As Exception
            bw.Write(False)
            bw.Write(True)
            Helpers.SerializeException(bw, ex)
            Return False
        End Try

        Do
            bw.Write(readSuccessful)
            If Not readSuccessful Then
                Exit Do
            End If

            For Each col In columns
                WriteFieldValue(bw, reader, col)
            Next

            Try
                readSuccessful = reader.Read()
            Catch ex As Exception
                bw.Write(False)
                bw.Write(True)
                Helpers.SerializeException(bw, ex)
                Return False
            End Try
        Loop

        ' Writes an error flag of False, meaning the rows ended without a failed read.
        bw.Write(False)
        Return True
    End Function

    ''' <summary>
    ''' Writes the null flag, then the value in the form ReadFieldValue expects for the column's
    ''' DbType. Both Nothing and DBNull.Value count as null and write only the flag.
    ''' </summary>
    Private Sub WriteFieldValue(writer As BinaryWriter, reader As IDataReader, col As SerializingColumnInfo)
        Dim fieldValue As Object = reader.GetValue(col.Index)
        Dim isNull As Boolean = fieldValue Is Nothing OrElse fieldValue Is DBNull.Value
        writer.Write(isNull)
        If Not isNull Then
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
                    Dim bytes As Byte() = DirectCast(fieldValue, Byte())
                    writer.Write(bytes.Length)
                    writer.Write(bytes)

                Case DbType.Date, DbType.DateTime
                    ' Stored as Int64 ticks, matching the read side.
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
                    writer.Write(CType(fieldValue, Guid).ToByteArray())
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Writes every result set, each followed by a Boolean that is True when another set
    ''' follows, then a closing False. Returns False as soon as a set ends with a read error
    ''' or NextResult fails.
    ''' </summary>
    Public Function SerializeData(reader As IDataReader, writer As BinaryWriter) As Boolean
        ' Starts True so the first result set is written; later passes run only after NextResult
        ' has returned True.
        Dim readResultSuccessful As Boolean = True
        Do
            If readResultSuccessful AndAlso Not WriteCurrentResultSetToStream(writer, reader) Then
                Return False
            End If

            'write out if we have another result set
            Try
                ' A NextResult failure writes False, True and then the exception, the same bytes a
                ' failed row read leaves. The function then returns False without writing the
                ' closing flag.
                readResultSuccessful = reader.NextResult()
            Catch ex As Exception
                writer.Write(False)
                writer.Write(True)
                Helpers.SerializeException(writer, ex)
                Return False
            End Try
            ' Tells the reader whether another result set follows. With a single set this is
            ' False, the loop ends, and the closing False below comes next.
            writer.Write(readResultSuccessful)
        Loop While readResultSuccessful

        'this is to protect against overwriting more data at the end
        writer.Write(False)
        Return True
    End Function

    ''' <summary>
    ''' Writes only the reader's current result set, with no following-set flag and no closing
    ''' False.
    ''' </summary>
    Public Function SerializeResultSet(reader As IDataReader, writer As BinaryWriter) As Boolean
        Return WriteCurrentResultSetToStream(writer, reader)
    End Function

End Class
