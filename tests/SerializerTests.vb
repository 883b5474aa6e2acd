''' <summary>Two result sets with a NULL, a Guid, bytes and two names that differ only in case.</summary>
Friend Module Sample

    Public Function Source() As DataSet
        Dim data As New DataSet()
        ' "id" and "ID" are two separate columns here, because DataTable allows names that differ
        ' only in case.
        Dim first = data.Tables.Add("first")
        first.Columns.Add("id", GetType(Integer))
        first.Columns.Add("ID", GetType(Integer))
        first.Columns.Add("note", GetType(String))
        first.Columns.Add("key", GetType(Guid))
        first.Columns.Add("bytes", GetType(Byte()))
        first.Rows.Add(1, 10, "one", New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"), New Byte() {1, 2})
        ' The second row holds the edge values: a NULL note, the empty Guid and a zero-length byte
        ' array.
        first.Rows.Add(2, 20, DBNull.Value, Guid.Empty, New Byte() {})
        Dim second = data.Tables.Add("second")
        second.Columns.Add("at", GetType(Date))
        second.Columns.Add("big", GetType(UInt64))
        ' UInt64.MaxValue checks that the top of the unsigned range survives the trip.
        second.Rows.Add(New Date(2026, 5, 6, 7, 8, 9), UInt64.MaxValue)
        Return data
    End Function

    ''' <summary>The rows of the source's table, and the second of the two "id" columns renamed.</summary>
    Public Sub AssertLikeSource(actual As DataTable, Optional index As Integer = 0)
        Dim expected As DataTable = Source().Tables(index)
        ' Only table 0 has the two id columns. After a round trip the test expects the second one
        ' named "ID1", with every other name unchanged.
        If index = 0 Then Assert.Equal({"id", "ID1", "note", "key", "bytes"}, actual.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal(expected.Rows.Count, actual.Rows.Count)
        For i As Integer = 0 To expected.Rows.Count - 1
            ' Compares whole rows by value, so the byte arrays, the DBNull and the Guid must all
            ' match.
            Assert.Equal(expected.Rows(i).ItemArray, actual.Rows(i).ItemArray)
        Next
    End Sub

    Public Sub AssertLikeSource(actual As DataSet)
        Assert.Equal(2, actual.Tables.Count)
        AssertLikeSource(actual.Tables(0), 0)
        AssertLikeSource(actual.Tables(1), 1)
    End Sub

End Module

Public Class CustomDataSerializerTests

    <Fact>
    Public Sub DataSet_FromABinaryReaderAndFromAStream_AndATable()
        Dim stream As MemoryStream = CustomDataSerializer.SerializeDataSet(Source().CreateDataReader())
        ' Rewinds the stream so each deserializer starts at the first byte. It is rewound again
        ' before the second read of the same data.
        stream.Position = 0
        AssertLikeSource(CustomDataSerializer.DeserializeDataSet(New BinaryReader(stream)))
        stream.Position = 0
        AssertLikeSource(CustomDataSerializer.DeserializeDataSet(stream))

        Dim table As MemoryStream = CustomDataSerializer.SerializeTable(Source().Tables(0).CreateDataReader())
        table.Position = 0
        AssertLikeSource(CustomDataSerializer.DeserializeTable(table))
    End Sub

End Class

Public Class StreamingDataSerializerTests

    <Fact>
    Public Sub DataSetAndTable_RoundTrip()
        ' SerializeDataSet returns True when every row was written, so the assert checks that the
        ' write succeeded.
        Dim data As Byte() = ToBytes(Sub(w) Assert.True(StreamingDataSerializer.SerializeDataSet(Source().CreateDataReader(), w)))
        AssertLikeSource(StreamingDataSerializer.DeserializeDataSet(New MemoryStream(data)))

        Dim table As Byte() = ToBytes(Sub(w) Assert.True(StreamingDataSerializer.SerializeTable(Source().Tables(0).CreateDataReader(), w)))
        AssertLikeSource(StreamingDataSerializer.DeserializeTable(ReaderOf(table)))
    End Sub

    <Fact>
    Public Sub ReadFailingMidway_GivesFalse_AndTheReaderGetsTheError()
        ' For n = 1 and 2 the query gives 5 and 10. At n = 3 it divides by zero, so SerializeTable
        ' stops partway and returns False.
        Dim data As Byte() = ToBytes(Sub(w) Assert.False(StreamingDataSerializer.SerializeTable(Item.ExecuteReader(New NpgsqlCommand("SELECT 10 / (3 - n) AS q FROM generate_series(1, 5) n")), w)))

        ' The bytes written before the failure carry the server's error, and reading them raises
        ' it with the database message as the inner exception.
        Dim ex = Assert.Throws(Of EnterpriseDataSourceException)(Sub() StreamingDataSerializer.DeserializeTable(ReaderOf(data)))
        Assert.Contains("division by zero", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub UnsupportedFieldType_IsRefused()
        Dim table As New DataTable()
        table.Columns.Add("span", GetType(TimeSpan))

        ' The streaming serializer refuses TimeSpan, although the EnterpriseDataReader test below
        ' carries a TimeSpan column.
        Assert.Throws(Of EnterpriseServerMessageException)(Sub() StreamingDataSerializer.SerializeTable(table.CreateDataReader(), New BinaryWriter(New MemoryStream())))
    End Sub

End Class

Public Class DataTableBinaryFormatterTests

    <Fact>
    Public Sub KeepsEachRowState_WithItsValues_AndRefusesAnythingElse()
        Dim table As New DataTable("rows")
        table.Columns.Add("id", GetType(Integer))
        table.Columns.Add("name", GetType(String))
        table.Rows.Add(1, "unchanged")
        table.Rows.Add(2, "before")
        table.Rows.Add(3, "deleted")
        table.AcceptChanges()
        ' Changing a row after AcceptChanges keeps "before" as its original value, and Delete
        ' keeps the deleted row's original values.
        table.Rows(1)("name") = "after"
        table.Rows(2).Delete()
        table.Rows.Add(4, "added")
        Dim formatter As New DataTableBinaryFormatter()
        Dim stream As New MemoryStream()

        formatter.Serialize(stream, table)
        stream.Position = 0
        Dim copy = DirectCast(formatter.Deserialize(stream), DataTable)

        Assert.Equal("rows", copy.TableName)
        Assert.Equal({DataRowState.Unchanged, DataRowState.Modified, DataRowState.Deleted, DataRowState.Added}, copy.Rows.Cast(Of DataRow)().Select(Function(r) r.RowState))
        Assert.Equal("unchanged", CStr(copy.Rows(0)("name")))
        ' The Modified row keeps both versions: "before" as Original and "after" as Current.
        Assert.Equal("before", CStr(copy.Rows(1)("name", DataRowVersion.Original)))
        Assert.Equal("after", CStr(copy.Rows(1)("name")))
        ' A deleted row can only be read through its Original version, here id 3.
        Assert.Equal(3, CInt(copy.Rows(2)("id", DataRowVersion.Original)))
        Assert.Equal("added", CStr(copy.Rows(3)("name")))
        ' The formatter accepts only a DataTable, so a DataSet is refused.
        Assert.Throws(Of EnterpriseDataSourceException)(Sub() formatter.Serialize(New MemoryStream(), New DataSet()))
    End Sub

End Class

Public Class EnterpriseDataReaderTests

    <Fact>
    Public Sub WrittenAndReadBack_KeepsEachTypeCode_FindsNamesInAnyCase_AndGuardsItsPosition()
        Dim table As New DataTable()
        For Each column In {("Name", GetType(String)), ("b", GetType(Byte)), ("s", GetType(Short)), ("l", GetType(Long)), ("f", GetType(Single)),
                            ("d", GetType(Double)), ("m", GetType(Decimal)), ("span", GetType(TimeSpan)), ("bytes", GetType(Byte())), ("flag", GetType(Boolean))}
            table.Columns.Add(column.Item1, column.Item2)
        Next
        table.Rows.Add("only", CByte(1), 2S, 3L, 4.5F, 5.5R, 6.5D, TimeSpan.FromSeconds(1.5), New Byte() {7}, True)
        Dim results As New ExecuteReaderResults()
        results.SetReturnReader(table.CreateDataReader())

        Dim rows = ExecuteReaderResults.CreateFromStream(ReaderOf(ToBytes(Sub(w) results.WriteDataToStream(w, "wire"))), "wire").ReturnReader

        Assert.Equal(0, rows.GetOrdinal("NAME"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() rows.GetOrdinal("missing"))
        ' Reading a value by name before the first Read is refused.
        Assert.Throws(Of InvalidOperationException)(Function() rows("name"))
        Assert.True(rows.Read())
        ' With a buffer of Nothing, GetBytes gives the field's length, 1, instead of copying.
        Assert.Equal(1L, rows.GetBytes(8, 0, Nothing, 0, 0))
        Dim chunk(3) As Byte
        ' The buffer has room for 4 bytes, but only the single stored byte is copied, so the count
        ' is 1.
        Assert.Equal(1L, rows.GetBytes(8, 0, chunk, 0, 4))
        Assert.Equal(CByte(7), chunk(0))
        ' Checks the first nine values, from the string through the byte array, for equal values
        ' after the round trip. The Boolean is checked below through its raw text.
        Assert.Equal(table.Rows(0).ItemArray.Take(9), Enumerable.Range(0, 9).Select(Function(i) rows.GetValue(i)))
        Assert.Equal("true", CStr(rows("flag").GetRawText()))
        Assert.False(rows.Read())
        ' After Read returns False, the last row is still readable.
        Assert.Equal("only", rows.GetString(0))
    End Sub

End Class

Public Class ExecuteStreamingReaderReaderTests

    <Fact>
    Public Sub UnknownColumnName_GivesEnterpriseDataSourceException()
        Dim table As New DataTable()
        table.Columns.Add("id", GetType(Integer))
        table.Rows.Add(1)
        ' A table written with SerializeDataSet is read here as a set with one result set.
        Dim data As New ExecuteStreamingReaderReader(ReaderOf(ToBytes(Sub(w) StreamingDataSerializer.SerializeDataSet(table.CreateDataReader(), w))))

        Assert.True(data.NextResultSet())
        Assert.True(data.Read())
        Assert.Throws(Of EnterpriseDataSourceException)(Function() data.GetValue(Of Integer)("missing"))
    End Sub

    <Fact>
    Public Sub NextResultFailingOnTheServer_GivesEnterpriseDataSourceException()
        ' The first statement succeeds and the second fails on the server, so the failure sits in
        ' the bytes after the first result set.
        Dim data As New ExecuteStreamingReaderReader(ReaderOf(ToBytes(Sub(w) StreamingDataSerializer.SerializeDataSet(Item.ExecuteReader(New NpgsqlCommand("SELECT 1 AS a; SELECT 1 / 0")), w))))

        Assert.True(data.NextResultSet())
        Assert.True(data.Read())
        Assert.False(data.Read())
        ' The error is raised only when the client moves to the failed set, with the database
        ' message as the inner exception.
        Dim ex = Assert.Throws(Of EnterpriseDataSourceException)(Function() data.NextResultSet())
        Assert.Contains("division by zero", ex.InnerException.Message)
    End Sub

End Class
