Imports System.Data
Imports VelmeNex.StrataFrame

''' <summary>
''' Holds the whole result in memory, one dictionary per row keyed by field name. Read moves
''' forward only, and nothing stays connected to the data source.
''' </summary>
Public Class EnterpriseDataReader
    Implements IDataReader


#Region " Fields/Types "

    ''' <summary>
    ''' These byte values are written to the stream as column type codes. Client and server must
    ''' use identical numbers, so existing values must not be renumbered or reused.
    ''' </summary>
    Private Enum DataType As Byte
        _Byte = 0
        _Short = 1
        _Integer = 2
        _Long = 3
        _Single = 4
        _Double = 5
        _Decimal = 6
        _DateTime = 7
        _String = 8
        _Object = 9
        _TimeSpan = 10
        _ByteArray = 11
    End Enum

    ''' <summary>
    ''' -1 means positioned before the first row. Item throws until Read moves the position to
    ''' 0.
    ''' </summary>
    Private _CurrentRecord As Integer = -1

    Private _Data As New List(Of CaseInsensitiveDictionary(Of Object))

    ''' <summary>
    ''' Keyed by ordinal. The write loops index from 0 to Count - 1, so the keys must run
    ''' contiguously from 0.
    ''' </summary>
    Private _DataTypes As New Dictionary(Of Integer, DataType)

    ''' <summary>
    ''' Also keyed by ordinal from 0 and expected to line up one-to-one with _DataTypes. A row's
    ''' values are looked up through these names.
    ''' </summary>
    Private _FieldNames As New Dictionary(Of Integer, String)

    Private _IsClosed As Boolean = False

    Private _RecordsAffected As Integer


#End Region

#Region " Properties "

    Public ReadOnly Property Depth() As Integer Implements System.Data.IDataReader.Depth
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property FieldCount() As Integer Implements System.Data.IDataReader.FieldCount
        Get
            ' Comes from the name map, so it is available before Read and stays the same for a
            ' result with zero rows.
            Return _FieldNames.Count
        End Get
    End Property

    ''' <summary>
    ''' Indicates if the EnterpriseDataReader has been closed.
    ''' </summary>
    ''' <value></value>
    ''' <returns>True if the EnterpriseDataReader is closed, False otherwise.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsClosed() As Boolean Implements System.Data.IDataReader.IsClosed
        Get
            Return _IsClosed
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements System.Data.IDataReader.Item
        Get
            ' An ordinal is translated to its field name before the row lookup. An ordinal
            ' outside 0 to FieldCount - 1 throws KeyNotFoundException from the dictionary.
            Return Item(_FieldNames(i))
        End Get
    End Property

    ''' <summary>
    ''' Gets the current row field value with the given column name.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <param name="name">The name of the column to get.</param>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal name As String) As Object Implements System.Data.IDataReader.Item
        Get
            ' Guards against access before the first Read. After the last row the position
            ' stays on that row, so values remain readable.
            If _CurrentRecord > -1 Then
                Return _Data(_CurrentRecord).Item(name)
            Else
                Throw New InvalidOperationException("The DataReader must be read before data is available.")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of records affected by the execution of the command on the remote data source.
    ''' </summary>
    ''' <value></value>
    ''' <returns>An <see cref="Int32" /> with the number of records affected by the execution of the command on the remote data source.</returns>
    ''' <remarks>The RecordsAffected property will only be set when a command operation (ExecureNonQuery, Insert, Update, Delete) is performed.</remarks>
    Public ReadOnly Property RecordsAffected() As Integer Implements System.Data.IDataReader.RecordsAffected
        Get
            ' Set only when the data is loaded, from the stream or from the source reader.
            ' Read and Close never change it.
            Return _RecordsAffected
        End Get
    End Property


#End Region

#Region " Methods "

    ''' <summary>
    ''' Matches exact types only. Anything not listed, such as Boolean, Guid or Char, falls to
    ''' _Object and travels as JSON.
    ''' </summary>
    Private Function GetDataType(ByVal FieldType As Type) As DataType

        If FieldType Is GetType(Byte) Then
            Return DataType._Byte
        ElseIf FieldType Is GetType(Short) Then
            Return DataType._Short
        ElseIf FieldType Is GetType(Integer) Then
            Return DataType._Integer
        ElseIf FieldType Is GetType(Long) Then
            Return DataType._Long
        ElseIf FieldType Is GetType(Single) Then
            Return DataType._Single
        ElseIf FieldType Is GetType(Double) Then
            Return DataType._Double
        ElseIf FieldType Is GetType(Decimal) Then
            Return DataType._Decimal
        ElseIf FieldType Is GetType(Date) Then
            Return DataType._DateTime
        ElseIf FieldType Is GetType(String) Then
            Return DataType._String
        ElseIf FieldType Is GetType(TimeSpan) Then
            Return DataType._TimeSpan
        ElseIf FieldType Is GetType(Byte()) Then
            Return DataType._ByteArray
        Else
            Return DataType._Object
        End If

    End Function

    ''' <summary>
    ''' The stream order is: records affected, field count and names, type count and codes, row
    ''' count and rows. Each value is preceded by a Boolean presence flag. This must mirror
    ''' WriteDataToStream exactly.
    ''' </summary>
    Friend Shared Function ReadDataFromStream(ByVal Reader As System.IO.BinaryReader) As EnterpriseDataReader

        Dim lDataReader As New EnterpriseDataReader

        'Start by getting the number of records affected.
        lDataReader._RecordsAffected = Reader.ReadInt32()

        'Now get the field names.
        Dim lLastFieldIndex As Integer = Reader.ReadInt32() - 1
        ' A count of N becomes N - 1 so the loop covers 0 to N - 1. A count of 0 gives -1, and
        ' the loop body never runs.
        For i As Integer = 0 To lLastFieldIndex
            lDataReader._FieldNames.Add(i, Reader.ReadString())
        Next

        'Now get the data types.
        Dim lLastTypeIndex As Integer = Reader.ReadInt32() - 1
        For i As Integer = 0 To lLastTypeIndex
            ' The byte is cast to DataType without validation.
            lDataReader._DataTypes.Add(i, CType(Reader.ReadByte(), DataType))
        Next

        'Now get the actual data.
        Dim lLastRecordIndex As Integer = Reader.ReadInt32() - 1
        ' Each row is read as one value per type code, in ordinal order. This relies on the
        ' type count equalling the field count.
        For i As Integer = 0 To lLastRecordIndex
            'Create a Field Name/Data/Type array.
            lDataReader._Data.Add(New CaseInsensitiveDictionary(Of Object))

            'Now add the records.
            For j As Integer = 0 To lDataReader._DataTypes.Count - 1
                ' A False flag stands for DBNull, and no payload bytes follow it.
                If Reader.ReadBoolean() Then
                    Select Case lDataReader._DataTypes(j)
                        Case DataType._Byte
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadByte)
                        Case DataType._ByteArray
                            ' Byte arrays are prefixed with their Int32 length, so ReadBytes
                            ' knows how many bytes belong to this value.
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadBytes(Reader.ReadInt32()))
                        Case DataType._DateTime
                            ' Dates travel as invariant-culture text, so the client's and
                            ' server's culture settings do not change how they are parsed.
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Date.Parse(Reader.ReadString(), System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.RoundtripKind))
                        Case DataType._Decimal
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadDecimal)
                        Case DataType._Double
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadDouble)
                        Case DataType._Integer
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadInt32)
                        Case DataType._Long
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadInt64)
                        Case DataType._Object
                            'We use Json serialization for objects.  We need to get the length of the serialized object first.
                            Dim lLength As Integer = Reader.ReadInt32()
                            Dim lJson As Byte() = Reader.ReadBytes(lLength)
                            Dim valueString As String = System.Text.Encoding.UTF8.GetString(lJson)
                            ' Deserializing to Object yields a JsonElement rather than the
                            ' type that was written, or Nothing for JSON null.
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), System.Text.Json.JsonSerializer.Deserialize(Of Object)(valueString))
                        Case DataType._Short
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadInt16)
                        Case DataType._Single
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadSingle)
                        Case DataType._String
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), Reader.ReadString)
                        Case DataType._TimeSpan
                            ' Time spans travel as Int64 ticks. For example, 1.5 seconds is
                            ' 15,000,000 ticks.
                            lDataReader._Data(i).Add(lDataReader._FieldNames(j), New TimeSpan(Reader.ReadInt64))
                    End Select
                Else
                    lDataReader._Data(i).Add(lDataReader._FieldNames(j), DBNull.Value)
                End If
            Next

        Next

        Return lDataReader

    End Function
    ''' <summary>
    ''' Writes in exactly the order ReadDataFromStream expects. Any change here must be made in
    ''' both methods.
    ''' </summary>
    Friend Sub WriteDataToStream(ByVal Writer As System.IO.BinaryWriter)

        'Start by writing the number of records affected.
        Writer.Write(_RecordsAffected)

        'Now write the field names
        Writer.Write(_FieldNames.Count)
        For i As Integer = 0 To _FieldNames.Count - 1
            Writer.Write(_FieldNames(i))
        Next

        'Now write the data types.
        Writer.Write(_DataTypes.Count)
        For i As Integer = 0 To _DataTypes.Count - 1
            Writer.Write(CByte(_DataTypes(i)))
        Next

        'Now write the actual data.
        Writer.Write(_Data.Count)
        For i As Integer = 0 To _Data.Count - 1
            For j As Integer = 0 To _FieldNames.Count - 1
                ' Only DBNull.Value is written as an absent value. Every other value gets a
                ' True flag and a payload for its column type.
                If _Data(i).Item(_FieldNames(j)) Is DBNull.Value Then
                    Writer.Write(False)
                Else
                    Writer.Write(True)
                    Select Case _DataTypes(j)
                        Case DataType._Byte
                            Writer.Write(CByte(_Data(i).Item(_FieldNames(j))))
                        Case DataType._ByteArray
                            ' The length prefix must come before the bytes so the reader can
                            ' size ReadBytes.
                            Writer.Write(CType(_Data(i).Item(_FieldNames(j)), Byte()).Length)
                            Writer.Write(CType(_Data(i).Item(_FieldNames(j)), Byte()))
                        Case DataType._DateTime
                            ' The round-trip format keeps the fractions of a second and the kind.
                            Writer.Write(CDate(_Data(i).Item(_FieldNames(j))).ToString("o", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                        Case DataType._Decimal
                            Writer.Write(CDec(_Data(i).Item(_FieldNames(j))))
                        Case DataType._Double
                            Writer.Write(CDbl(_Data(i).Item(_FieldNames(j))))
                        Case DataType._Integer
                            Writer.Write(CInt(_Data(i).Item(_FieldNames(j))))
                        Case DataType._Long
                            Writer.Write(CLng(_Data(i).Item(_FieldNames(j))))
                        Case DataType._Object
                            ' The prefix counts UTF-8 bytes, not characters. For example, "é"
                            ' contributes 2 bytes to the length.
                            Dim valueString As String = System.Text.Json.JsonSerializer.Serialize(_Data(i).Item(_FieldNames(j)))
                            Dim valueBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(valueString)
                            Writer.Write(valueBytes.Length)
                            Writer.Write(valueBytes)
                        Case DataType._Short
                            Writer.Write(CShort(_Data(i).Item(_FieldNames(j))))
                        Case DataType._Single
                            Writer.Write(CSng(_Data(i).Item(_FieldNames(j))))
                        Case DataType._String
                            ' BinaryWriter writes its own length prefix for strings, which
                            ' ReadString consumes on the other side.
                            Writer.Write(CStr(_Data(i).Item(_FieldNames(j))))
                        Case DataType._TimeSpan
                            Writer.Write(CType(_Data(i).Item(_FieldNames(j)), TimeSpan).Ticks)
                    End Select
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Marks the EnterpriseDataReader class as closed.
    ''' </summary>
    ''' <remarks>This method does nothing other than mark the EnterpriseDataReader as closed.  The content is still available for reading and there is no remote connection to close.</remarks>
    Public Sub Close() Implements System.Data.IDataReader.Close
        ' Only sets the flag. Rows, Read and the getters keep working after Close.
        _IsClosed = True
    End Sub


    ''' <summary>
    ''' Gets the boolean value at the given ordinal.
    ''' </summary>
    ''' <param name="i">The ordinal value to get the value from.</param>
    ''' <returns>The boolean value at the given ordinal.</returns>
    ''' <remarks></remarks>
    Public Function GetBoolean(ByVal i As Integer) As Boolean Implements System.Data.IDataReader.GetBoolean
        If TypeOf Item(i) Is System.Text.Json.JsonElement Then Return DirectCast(Item(i), System.Text.Json.JsonElement).GetBoolean()
        Return CBool(Item(i))
    End Function

    ''' <summary>
    ''' Gets the byte value at the given ordinal.
    ''' </summary>
    ''' <param name="i">The ordinal value to get the value from.</param>
    ''' <returns>The byte value at the given ordinal.</returns>
    ''' <remarks></remarks>
    Public Function GetByte(ByVal i As Integer) As Byte Implements System.Data.IDataReader.GetByte
        Return CByte(Item(i))
    End Function

    ''' <summary>
    ''' Gets the substitute bytes of a binary field.
    ''' </summary>
    ''' <param name="i">The index of the field to read from.</param>
    ''' <param name="fieldOffset">The index within the field from which to start reading.</param>
    ''' <param name="buffer">The buffer into which to write the bytes.</param>
    ''' <param name="bufferoffset">The index in the buffer in which to begin writing.</param>
    ''' <param name="length">The number of bytes to read.</param>
    ''' <returns>The number of bytes read.</returns>
    ''' <remarks></remarks>
    Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataReader.GetBytes

        ' A Nothing buffer gives the field's length. Otherwise at most the bytes left after
        ' fieldOffset are copied and their count returned; for example, a 100-byte field at
        ' offset 40 with a length of 80 returns 60.
        If buffer Is Nothing Then Return CType(Item(i), Byte()).Length
        length = CInt(Math.Min(length, CType(Item(i), Byte()).Length - fieldOffset))
        Array.Copy(CType(Item(i), Byte()), fieldOffset, buffer, bufferoffset, length)
        Return length

    End Function

    ''' <summary>
    ''' Gets the character value at the given ordinal.
    ''' </summary>
    ''' <param name="i">The ordinal value to get the value from.</param>
    ''' <returns>The character value at the given ordinal.</returns>
    ''' <remarks></remarks>
    Public Function GetChar(ByVal i As Integer) As Char Implements System.Data.IDataReader.GetChar
        Return CChar(Item(i))
    End Function

    ''' <summary>
    ''' Gets the byte value at the given ordinal.
    ''' </summary>
    ''' <param name="i">The ordinal value to get the value from.</param>
    ''' <param name="fieldoffset">The index within the field from which to start reading.</param>
    ''' <param name="buffer">The buffer into which to write the characters.</param>
    ''' <param name="bufferoffset">The index in the buffer in which to begin writing.</param>
    ''' <param name="length">The number of bytes to read.</param>
    ''' <returns>The byte value at the given ordinal.</returns>
    ''' <remarks></remarks>
    Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements System.Data.IDataReader.GetChars

        If buffer Is Nothing Then Return CType(Item(i), Char()).Length
        length = CInt(Math.Min(length, CType(Item(i), Char()).Length - fieldoffset))
        Array.Copy(CType(Item(i), Char()), fieldoffset, buffer, bufferoffset, length)
        Return length

    End Function

    ''' <summary>
    ''' Gets the Enterprise data reader at the given ordinal.
    ''' </summary>
    ''' <param name="i">The ordinal value to get the value from.</param>
    ''' <returns>Not used at this time.</returns>
    ''' <remarks>Method is not implemented on the Enterprise data reader class at this time.</remarks>
    Public Function GetData(ByVal i As Integer) As System.Data.IDataReader Implements System.Data.IDataReader.GetData
        Throw New NotImplementedException("The GetData method is not implemented on the EnterpriseDataReader class.")
    End Function

    Public Function GetDataTypeName(ByVal i As Integer) As String Implements System.Data.IDataReader.GetDataTypeName
        ' Uses the runtime type of the current row's value, so it needs a prior Read and
        ' reports System.DBNull for a null value.
        Return Item(i).GetType.ToString
    End Function

    Public Function GetDateTime(ByVal i As Integer) As Date Implements System.Data.IDataReader.GetDateTime
        Return CDate(Item(i))
    End Function

    Public Function GetDecimal(ByVal i As Integer) As Decimal Implements System.Data.IDataReader.GetDecimal
        Return CDec(Item(i))
    End Function

    Public Function GetDouble(ByVal i As Integer) As Double Implements System.Data.IDataReader.GetDouble
        Return CDbl(Item(i))
    End Function

    Public Function GetFieldType(ByVal i As Integer) As System.Type Implements System.Data.IDataReader.GetFieldType
        ' Reports the current value's runtime type rather than the column's declared type. It
        ' throws before the first Read and gives DBNull's type for null values.
        Return Item(i).GetType
    End Function

    Public Function GetFloat(ByVal i As Integer) As Single Implements System.Data.IDataReader.GetFloat
        Return CSng(Item(i))
    End Function

    Public Function GetGuid(ByVal i As Integer) As System.Guid Implements System.Data.IDataReader.GetGuid
        If TypeOf Item(i) Is System.Text.Json.JsonElement Then Return DirectCast(Item(i), System.Text.Json.JsonElement).GetGuid()
        Return CType(Item(i), Guid)
    End Function

    Public Function GetInt16(ByVal i As Integer) As Short Implements System.Data.IDataReader.GetInt16
        Return CShort(Item(i))
    End Function

    Public Function GetInt32(ByVal i As Integer) As Integer Implements System.Data.IDataReader.GetInt32
        Return CInt(Item(i))
    End Function

    Public Function GetInt64(ByVal i As Integer) As Long Implements System.Data.IDataReader.GetInt64
        Return CLng(Item(i))
    End Function

    ''' <summary>
    ''' Gets the name of the given column.
    ''' </summary>
    ''' <param name="i">The ordinal column to get the name for.</param>
    ''' <returns>The name of the column.</returns>
    ''' <remarks></remarks>
    Public Function GetName(ByVal i As Integer) As String Implements System.Data.IDataReader.GetName
        Return _FieldNames(i)
    End Function

    Public Function GetOrdinal(ByVal name As String) As Integer Implements System.Data.IDataReader.GetOrdinal
        For Each lKey As Integer In _FieldNames.Keys
            ' A case-insensitive linear scan that returns the first matching ordinal.
            If _FieldNames(lKey).Equals(name, StringComparison.OrdinalIgnoreCase) Then Return lKey
        Next
        ' IndexOutOfRangeException is the exception IDataRecord callers expect for an unknown
        ' name.
        Throw New IndexOutOfRangeException("The given field name does not exist within the data reader.")
    End Function

    ''' <summary>
    ''' Gets the column schema for the given data reader.
    ''' </summary>
    ''' <returns>Not used at this time.</returns>
    ''' <remarks>Method is not implemented on the Enterprise data reader class at this time.</remarks>
    Public Function GetSchemaTable() As System.Data.DataTable Implements System.Data.IDataReader.GetSchemaTable
        Throw New NotImplementedException("The GetSchemaTable() method is not implemented on the EnterpriseDataReader class.")
    End Function

    Public Function GetString(ByVal i As Integer) As String Implements System.Data.IDataReader.GetString
        Return CStr(Item(i))
    End Function

    Public Function GetValue(ByVal i As Integer) As Object Implements System.Data.IDataReader.GetValue
        Return Item(i)
    End Function

    ''' <summary>
    ''' Gets all the attribute fields in the current row.
    ''' </summary>
    ''' <returns>Not used at this time.</returns>
    ''' <remarks>Method is not implemented on the Enterprise data reader class at this time.</remarks>
    Public Function GetValues(ByVal values() As Object) As Integer Implements System.Data.IDataReader.GetValues
        Throw New NotImplementedException("The GetValues() method is not implemented on the EnterpriseDataReader class.")
    End Function

    Public Function IsDBNull(ByVal i As Integer) As Boolean Implements System.Data.IDataReader.IsDBNull
        ' Only DBNull.Value counts as null here. A Nothing value returns False.
        Return (Item(i) Is DBNull.Value)
    End Function

    ''' <summary>
    ''' Gets whether or not the Enterprise Data Reader can advance to the next result.
    ''' </summary>
    ''' <returns>Enterprise Data Reader only returns one result data set, so this is always false.</returns>
    ''' <remarks>Method is not implemented on the Enterprise data reader class at this time.</remarks>
    Public Function NextResult() As Boolean Implements System.Data.IDataReader.NextResult
        Throw New NotImplementedException("The NextResult() method is not implemented on the EnterpriseDataReader class.")
    End Function

    ''' <summary>
    ''' Advances the Enterprise data reader to the next record.
    ''' </summary>
    ''' <returns>True if there are more rows, False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Read() As Boolean Implements System.Data.IDataReader.Read
        ' With zero rows, Count - 1 is -1, which equals the starting position, so the first
        ' Read returns False. Once on the last row, Read keeps returning False without moving.
        If _CurrentRecord = _Data.Count - 1 Then
            Return False
        Else
            _CurrentRecord += 1
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads the source to its end but does not close it. Call this only on a fresh instance,
    ''' because adding an existing ordinal to the field maps throws.
    ''' </summary>
    Public Sub SetDataFromReader(ByVal Reader As System.Data.IDataReader)

        'Get the records affected in the reader.
        _RecordsAffected = Reader.RecordsAffected

        'Go ahead and doe the field names now.
        For i As Integer = 0 To Reader.FieldCount - 1
            _FieldNames.Add(i, Reader.GetName(i))
        Next

        'Now do the field types.
        For i As Integer = 0 To Reader.FieldCount - 1
            ' Takes the declared column type, not the runtime value type. The type code then
            ' decides how each value is written.
            _DataTypes.Add(i, GetDataType(Reader.GetFieldType(i)))
        Next

        'Now go into the actual data in the reader.
        While Reader.Read
            'Create a new field data array.
            Dim lDict As New CaseInsensitiveDictionary(Of Object)
            For i As Integer = 0 To Reader.FieldCount - 1
                ' Values are stored as the source returns them, including DBNull. Conversion
                ' to the wire type happens only in WriteDataToStream.
                lDict.Add(_FieldNames(i), Reader(i))
            Next
            _Data.Add(lDict)
        End While

    End Sub


#End Region

#Region " IDisposable Support "

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' The reader holds no unmanaged or connection resources, so there is nothing to
        ' release here.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
