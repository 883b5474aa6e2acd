''' <summary>Represents an object used to serialize and deserialize a DataTable.</summary>
Public Class DataTableBinaryFormatter
  ''' <summary>Returns the .NET Type associated with the corresponding DbType.</summary>
  ''' <param name="dbType">Any System.Data.DbType.</param>
  Private Shared Function GetTypeFromDbType(ByVal dbType As System.Data.DbType) As System.Type
    Select Case dbType
      Case System.Data.DbType.String
        Return GetType(System.String)
      Case System.Data.DbType.StringFixedLength
        Return GetType(System.Char)
      Case System.Data.DbType.Int16
        Return GetType(System.Int16)
      Case System.Data.DbType.Int32
        Return GetType(System.Int32)
      Case System.Data.DbType.Int64
        Return GetType(System.Int64)
      Case System.Data.DbType.Binary
        Return GetType(System.Byte())
      Case System.Data.DbType.Date, System.Data.DbType.DateTime
        Return GetType(System.DateTime)
      Case System.Data.DbType.Boolean
        Return GetType(System.Boolean)
      Case System.Data.DbType.Byte
        Return GetType(System.Byte)
      Case System.Data.DbType.Decimal
        Return GetType(System.Decimal)
      Case System.Data.DbType.Double
        Return GetType(System.Double)
      Case System.Data.DbType.Single
        Return GetType(System.Single)
      Case System.Data.DbType.SByte
        Return GetType(System.SByte)
      Case System.Data.DbType.UInt16
        Return GetType(System.UInt16)
      Case System.Data.DbType.UInt32
        Return GetType(System.UInt32)
      Case System.Data.DbType.UInt64
        Return GetType(System.UInt64)
      Case System.Data.DbType.Guid
        Return GetType(System.Guid)
      Case Else
        Throw New EnterpriseServerMessageException("The specified DbType '" & dbType.ToString() & "' is not supported for custom serialization.")
    End Select
  End Function

  ''' <summary>Returns the DbType associated with the corresponding .NET Type.</summary>
  ''' <param name="t">Any System.Type.</param>
  Private Shared Function GetDbTypeFromType(ByVal t As System.Type) As System.Data.DbType
    If t Is GetType(System.String) Then
      Return System.Data.DbType.String
    ElseIf t Is GetType(System.Int16) Then
      Return System.Data.DbType.Int16
    ElseIf t Is GetType(System.Int32) Then
      Return System.Data.DbType.Int32
    ElseIf t Is GetType(System.Int64) Then
      Return System.Data.DbType.Int64
    ElseIf t Is GetType(System.Byte()) Then
      Return System.Data.DbType.Binary
    ElseIf t Is GetType(System.DateTime) Then
      Return System.Data.DbType.Date
    ElseIf t Is GetType(System.Boolean) Then
      Return System.Data.DbType.Boolean
    ElseIf t Is GetType(System.Byte) Then
      Return System.Data.DbType.Byte
    ElseIf t Is GetType(System.Char) Then
      Return System.Data.DbType.StringFixedLength
    ElseIf t Is GetType(System.Decimal) Then
      Return System.Data.DbType.Decimal
    ElseIf t Is GetType(System.Double) Then
      Return System.Data.DbType.Double
    ElseIf t Is GetType(System.Single) Then
      Return System.Data.DbType.Single
    ElseIf t Is GetType(System.SByte) Then
      Return System.Data.DbType.SByte
    ElseIf t Is GetType(System.UInt16) Then
      Return System.Data.DbType.UInt16
    ElseIf t Is GetType(System.UInt32) Then
      Return System.Data.DbType.UInt32
    ElseIf t Is GetType(System.UInt64) Then
      Return System.Data.DbType.UInt64
    ElseIf t Is GetType(System.Guid) Then
      Return System.Data.DbType.Guid
    Else
      Throw New EnterpriseServerMessageException("The specified type '" & t.FullName & "' is not supported for DataTable serialization.")
    End If
  End Function

  ''' <summary>Deserializes a DataTable from the specified Stream.</summary>
  ''' <param name="serializationStream">The Stream from which to get the serialized DataTable.</param>
  Public Function Deserialize(ByVal serializationStream As System.IO.Stream) As Object
    Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(serializationStream)

    ' create the table
    Dim dt As System.Data.DataTable = New System.Data.DataTable(br.ReadString())

    ' get the number of columns
    Dim colCount As Integer = br.ReadInt32()
    If colCount < 0 Then
      Throw New EnterpriseServerMessageException("The serialized DataTable contains an invalid column count.")
    End If
    Dim cols As List(Of SerializingColumnInfo) = New List(Of SerializingColumnInfo)()

    ' loop through each column
    For c As Integer = 0 To colCount - 1
      ' get the name
      Dim strName As String = br.ReadString()

      ' get the type and proper DbType equivalent
      Dim dbtProposed As System.Data.DbType = CType(br.ReadInt32(), System.Data.DbType)

      ' create the column
      Dim col As System.Data.DataColumn = New System.Data.DataColumn(strName, GetTypeFromDbType(dbtProposed))

      ' add the column to the table
      dt.Columns.Add(col)

      ' add the column and data type to the serializable column list
      cols.Add(New SerializingColumnInfo(col, dbtProposed))
    Next

    ' get the number of rows
    Dim rowCount As Integer = br.ReadInt32()

    ' loop through each row
    For r As Integer = 0 To rowCount - 1
      ' create a row
      Dim rw As System.Data.DataRow = dt.NewRow()

      ' add the row to the table so the values can be set
      dt.Rows.Add(rw)

      ' set the values based on the row state
      Dim dtrs As System.Data.DataRowState = CType(br.ReadInt32(), System.Data.DataRowState)

      Select Case dtrs
        Case System.Data.DataRowState.Added
          ' read the current field values
          ReadFieldValues(br, rw, cols)
        Case System.Data.DataRowState.Deleted
          ' read the original field values
          ReadFieldValues(br, rw, cols)

          ' Accept the changes since there is no IDataReader available to enumerate the row
          rw.AcceptChanges()

          ' now delete the row
          rw.Delete()
        Case System.Data.DataRowState.Modified
          ' read the original field values
          ReadFieldValues(br, rw, cols)

          ' Accept the changes since there is no IDataReader available to enumerate the row
          ' as the original row values and DataRowVersion.Original
          rw.AcceptChanges()

          ' now read the new values or the current field values
          ReadFieldValues(br, rw, cols)
        Case System.Data.DataRowState.Detached
          ' do nothing, since this DataRow was likely removed from the table's collection
        Case System.Data.DataRowState.Unchanged
          ' read the original field values
          ReadFieldValues(br, rw, cols)

          ' Accept the changes since there is no IDataReader available to enumerate the row
          rw.AcceptChanges()
      End Select
    Next

    ' return the table
    Return dt
  End Function

  ''' <summary>Serializes a DataTable to the specified Stream.</summary>
  ''' <param name="serializationStream">The Stream where the DataTable will be serialized.</param>
  ''' <param name="graph">The DataTable to serialize.</param>
  Public Sub Serialize(ByVal serializationStream As System.IO.Stream, ByVal graph As Object)
    Dim dt As System.Data.DataTable = TryCast(graph, System.Data.DataTable)

    If dt Is Nothing Then
      Throw New EnterpriseDataSourceException("The DataTableBinaryFormatter can only be used to serialize and deserialize DataTable objects.")
    End If

    Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(serializationStream)

    ' write the table name
    bw.Write(dt.TableName)

    ' write the number of columns
    bw.Write(dt.Columns.Count)

    ' define a list of column/dbtype for row serialization
    Dim cols As List(Of SerializingColumnInfo) = New List(Of SerializingColumnInfo)(dt.Columns.Count)

    ' loop through each column
    Dim dbt As System.Data.DbType
    For Each col As System.Data.DataColumn In dt.Columns
      ' write the column name
      bw.Write(col.ColumnName)

      ' write the column type and proper DbType equivalent
      dbt = GetDbTypeFromType(col.DataType)
      bw.Write(CInt(dbt))

      ' add the column and data type to the serializable column list
      cols.Add(New SerializingColumnInfo(col, dbt))
    Next

    ' get the rows that should be serialized
    Dim rows() As System.Data.DataRow = dt.[Select](String.Empty, String.Empty, System.Data.DataViewRowState.Unchanged Or System.Data.DataViewRowState.Added Or System.Data.DataViewRowState.Deleted Or System.Data.DataViewRowState.ModifiedCurrent)

    ' write the number of rows
    bw.Write(dt.Rows.Count)

    ' loop through each row
    For Each rw As System.Data.DataRow In rows
      ' write the row state
      bw.Write(CInt(rw.RowState))

      ' determine the values to add based on the state
      Select Case rw.RowState
        Case System.Data.DataRowState.Added
          ' write the current field values
          WriteFieldValues(bw, rw, cols, System.Data.DataRowVersion.Current)
        Case System.Data.DataRowState.Deleted
          ' write the original field values
          WriteFieldValues(bw, rw, cols, System.Data.DataRowVersion.Original)
        Case System.Data.DataRowState.Modified
          ' write the original field values
          WriteFieldValues(bw, rw, cols, System.Data.DataRowVersion.Original)

          ' write the new values or the current field values
          WriteFieldValues(bw, rw, cols, System.Data.DataRowVersion.Current)
        Case Else
          ' write the current field values
          WriteFieldValues(bw, rw, cols, System.Data.DataRowVersion.Current)
      End Select
    Next
  End Sub

  ''' <summary>Fetches the row values and sets them on the DataRow object.</summary>
  ''' <param name="br">The BinaryReader used to get the values.</param>
  ''' <param name="row">The DataRow object to set the values on.</param>
  ''' <param name="columns">A generic list of columns to read.</param>
  Private Sub ReadFieldValues(ByVal br As System.IO.BinaryReader, ByVal row As System.Data.DataRow, ByVal columns As List(Of SerializingColumnInfo))
    For Each ci As SerializingColumnInfo In columns
      row.Item(ci.Column) = ReadFieldValue(br, ci.DbType)
    Next
  End Sub

  ''' <summary>Gets the row values and writes them on the BinaryWriter.</summary>
  ''' <param name="bw">The BinaryWriter used to write the values to the stream.</param>
  ''' <param name="row">The DataRow object to get the values from.</param>
  ''' <param name="columns">A generic list of columns to write.</param>
  ''' <param name="version">The version of the values to write.</param>
  Private Sub WriteFieldValues(ByVal bw As System.IO.BinaryWriter, ByVal row As System.Data.DataRow, ByVal columns As List(Of SerializingColumnInfo), ByVal version As System.Data.DataRowVersion)
    For Each ci As SerializingColumnInfo In columns
      ' get the value, type-casting as necessary
      Dim val As Object = row.Item(ci.Column, version)

      If val Is Nothing OrElse val Is DBNull.Value Then
        ' Set the flag indicating that the value is null
        bw.Write(True)
      Else
        ' Set the flag indicating that the value is not null
        bw.Write(False)

        ' write the value to the binary writer based on its type
        Select Case ci.DbType
          Case System.Data.DbType.String, System.Data.DbType.StringFixedLength
            bw.Write(CStr(val))
          Case System.Data.DbType.Int16
            bw.Write(CShort(val))
          Case System.Data.DbType.Int32
            bw.Write(CInt(val))
          Case System.Data.DbType.Int64
            bw.Write(CLng(val))
          Case System.Data.DbType.Binary
            Dim byteArray() As Byte = DirectCast(val, Byte())

            bw.Write(byteArray.Length)
            bw.Write(byteArray)
          Case System.Data.DbType.Date, System.Data.DbType.DateTime
            bw.Write(CDate(val).Ticks())
          Case System.Data.DbType.Boolean
            bw.Write(CBool(val))
          Case System.Data.DbType.Byte
            bw.Write(CByte(val))
          Case System.Data.DbType.Decimal
            bw.Write(CDec(val))
          Case System.Data.DbType.Double
            bw.Write(CDbl(val))
          Case System.Data.DbType.Single
            bw.Write(CSng(val))
          Case System.Data.DbType.SByte
            bw.Write(CSByte(val))
          Case System.Data.DbType.UInt16
            bw.Write(CUShort(val))
          Case System.Data.DbType.UInt32
            bw.Write(CUInt(val))
          Case System.Data.DbType.UInt64
            bw.Write(CULng(val))
          Case System.Data.DbType.Guid
            bw.Write(DirectCast(val, Guid).ToByteArray)
        End Select
      End If
    Next
  End Sub

  ''' <summary>Determines the proper data type to read from the reader and returns the value.</summary>
  ''' <param name="reader">The BinaryReader to be read from.</param>
  ''' <param name="dbType">The DbType to read from the BinaryReader.</param>
  Private Shared Function ReadFieldValue(ByVal reader As System.IO.BinaryReader, ByVal dbType As System.Data.DbType) As Object
    If reader.ReadBoolean() Then
      Return DBNull.Value
    End If

    Select Case dbType
      Case System.Data.DbType.String, System.Data.DbType.StringFixedLength
        Return reader.ReadString()
      Case System.Data.DbType.Int16
        Return reader.ReadInt16()
      Case System.Data.DbType.Int32
        Return reader.ReadInt32()
      Case System.Data.DbType.Int64
        Return reader.ReadInt64()
      Case System.Data.DbType.Binary
        Return reader.ReadBytes(reader.ReadInt32())
      Case System.Data.DbType.Date, System.Data.DbType.DateTime
        Return New Date(reader.ReadInt64())
      Case System.Data.DbType.Boolean
        Return reader.ReadBoolean()
      Case System.Data.DbType.Byte
        Return reader.ReadByte()
      Case System.Data.DbType.Decimal
        Return reader.ReadDecimal()
      Case System.Data.DbType.Double
        Return reader.ReadDouble()
      Case System.Data.DbType.Single
        Return reader.ReadSingle()
      Case System.Data.DbType.SByte
        Return reader.ReadSByte()
      Case System.Data.DbType.UInt16
        Return reader.ReadUInt16()
      Case System.Data.DbType.UInt32
        Return reader.ReadUInt32()
      Case System.Data.DbType.UInt64
        Return reader.ReadUInt64()
      Case System.Data.DbType.Guid
        Return New Guid(reader.ReadBytes(16))
      Case Else
        Throw New EnterpriseServerMessageException("The specified DbType '" & dbType.ToString() & "' is not supported for custom serialization.")
    End Select
  End Function

  ''' <summary>A private class used to associate a DataColumn with a DbType.</summary>
  Private Class SerializingColumnInfo
    ''' <summary>A reference to the DataColumn being serialized.</summary>
    Public Column As System.Data.DataColumn

    ''' <summary>The index of the column being serialized.</summary>
    Public Index As Integer

    ''' <summary>The DbType to use for serialization.</summary>
    Public DbType As System.Data.DbType

    ''' <summary>Creates a new instance of the SerializingColumnInfo class.</summary>
    ''' <param name="index">The index of the column being serialized.</param>
    ''' <param name="dbType">The DbType to use for serialization.</param>
    Public Sub New(ByVal index As Integer, ByVal dbType As System.Data.DbType)
      Me.Index = index
      Me.DbType = dbType
    End Sub

    ''' <summary>Creates a new instance of the SerializingColumnInfo class.</summary>
    ''' <param name="column">A reference to the DataColumn being serialized.</param>
    ''' <param name="dbType">The DbType to use for serialization.</param>
    Public Sub New(ByVal column As System.Data.DataColumn, ByVal dbType As System.Data.DbType)
      Me.Column = column
      Me.DbType = dbType
    End Sub
  End Class
End Class
