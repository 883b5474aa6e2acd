''' <summary>
''' Round-trip tests for the request and result wire format. Each test builds a message, writes it
''' with WriteDataToStream into bytes through ToBytes, and rebuilds it with CreateFromStream through
''' ReaderOf. A serialization type is first registered under a key with
''' RequestProcessor.SetSerializationType, and that same key is passed to both the writer and the
''' reader. The command test then applies the received descriptor to a fresh command from Item, as a
''' server would, and compares parameter kinds, values, sizes and directions. The result tests cover
''' a server exception and output parameters.
''' </summary>
Public Class DbCommandDescriptorTests

    <Theory>
    <InlineData(SerializationType.None)>
    <InlineData(SerializationType.Utc)>
    Public Sub EveryParameterKind_CrossesTheWire_AndIsSetOnTheServersCommand(type As SerializationType)
        ' The key carries the type name, so the two theory cases register separate settings and
        ' neither overwrites the other's.
        Dim wireKey As String = "wire " & type.ToString()
        RequestProcessor.SetSerializationType(wireKey, type)
        Dim values As New Dictionary(Of DbType, Object) From {
            {DbType.Binary, New Byte() {1, 2, 3}}, {DbType.Guid, New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")},
            {DbType.Date, New Date(2026, 3, 4)}, {DbType.DateTime, New Date(2026, 3, 4, 5, 6, 7)},
            {DbType.Time, New Date(1, 1, 1, 8, 9, 10)}, {DbType.DateTime2, New Date(2026, 12, 31, 23, 59, 59)},
            {DbType.DateTimeOffset, New DateTimeOffset(2026, 3, 4, 5, 6, 7, TimeSpan.FromHours(2))},
            {DbType.Boolean, True}, {DbType.Byte, CByte(200)}, {DbType.SByte, CSByte(-8)},
            {DbType.Decimal, 12.5D}, {DbType.Currency, 3.25D}, {DbType.VarNumeric, 1.5D},
            {DbType.Double, 2.5R}, {DbType.Single, 1.25F},
            {DbType.Int16, 16S}, {DbType.Int32, 32}, {DbType.Int64, 64L},
            {DbType.UInt16, 16US}, {DbType.UInt32, 32UI}, {DbType.UInt64, 64UL},
            {DbType.String, "text"}, {DbType.AnsiString, "ansi"}, {DbType.AnsiStringFixedLength, "fixed"},
            {DbType.StringFixedLength, "nfixed"}, {DbType.Xml, "<a/>"}}
        ' Npgsql refuses these kinds on its parameters and gives some others back as another kind (Byte
        ' as Int16, DateTime2 as DateTime ...), so the client sets every kind on the descriptors
        Dim refused() As DbType = {DbType.SByte, DbType.UInt16, DbType.UInt32, DbType.UInt64}
        ' The host's Item comes first: it sets Npgsql's timestamp switch before any DateTime parameter is made
        Dim command As DbCommand = Item.CreateBlankDbCommand()
        command.CommandText = "SELECT 1"
        command.CommandTimeout = 17
        For Each pair In values
            ' Refused kinds go onto the Npgsql parameter as Object. Every parameter gets Size 9
            ' and InputOutput, so the test can check that both survive the trip.
            command.Parameters.Add(New NpgsqlParameter("p" & pair.Key.ToString(), pair.Value) With {.DbType = If(refused.Contains(pair.Key), DbType.Object, pair.Key), .Size = 9, .Direction = ParameterDirection.InputOutput})
        Next
        ' These three cover the edge values: DBNull, a parameter never given a value, and a value
        ' that is an exception.
        command.Parameters.Add(New NpgsqlParameter("null", DbType.Int32) With {.Value = DBNull.Value})
        command.Parameters.Add(New NpgsqlParameter("nothing", DbType.String))
        command.Parameters.Add(New NpgsqlParameter("error", New InvalidOperationException("boom")) With {.DbType = DbType.Object})
        ' True and "tx" come back as IsTransactional and TransactionKey, which are checked after
        ' the trip.
        Dim request As New ExecuteNonQueryParams(New DbCommandDescriptor(command, True, "tx", Item), wireKey)
        For Each pair In values
            ' The descriptors capture whatever kind Npgsql reports, so each one is reset to the
            ' intended kind before sending.
            request.Command.GetParameters().Single(Function(d) d.ParameterName = "p" & pair.Key.ToString()).DbType = pair.Key
        Next

        Dim received = ExecuteNonQueryParams.CreateFromStream(ReaderOf(ToBytes(Sub(w) request.WriteDataToStream(w, wireKey))), wireKey).Command
        Dim server As DbCommand = Item.CreateBlankDbCommand()
        received.SetPropertiesOnCommand(server)
        For Each descriptor In received.GetParameters()
            Dim parameter As DbParameter = Item.CreateBlankDbParameter()
            ' The received descriptor is applied through Item, which gives the server's parameter
            ' its name, kind, direction, size and value.
            descriptor.SetPropertiesOnParameter(parameter, Item)
            server.Parameters.Add(parameter)
        Next

        Assert.True(received.IsTransactional)
        Assert.Equal("tx", received.TransactionKey)
        Assert.Equal("SELECT 1", server.CommandText)
        Assert.Equal(17, server.CommandTimeout)
        For Each pair In values
            Dim name As String = "p" & pair.Key.ToString()
            Dim descriptor = received.GetParameters().Single(Function(d) d.ParameterName = name)
            Assert.Equal(pair.Key, descriptor.DbType)
            Assert.Equal(Of Object)(pair.Value, descriptor.Value)
            Dim parameter As DbParameter = server.Parameters(name)
            ' The server's kind is compared with what Npgsql reports for the client's own
            ' parameter, because the provider maps a kind the same way when it is set on either
            ' side.
            Assert.Equal(command.Parameters(name).DbType, parameter.DbType)
            Assert.Equal(ParameterDirection.InputOutput, parameter.Direction)
            Assert.Equal(Of Object)(pair.Value, parameter.Value)
            ' Size 9 survives only for byte arrays and for strings that are not Xml. For example,
            ' "text" keeps 9, while Xml "<a/>" and Int32 32 read back 0.
            Assert.Equal(If(TypeOf pair.Value Is Byte() OrElse TypeOf pair.Value Is String AndAlso pair.Key <> DbType.Xml, 9, 0), parameter.Size)
        Next
        Assert.Same(DBNull.Value, server.Parameters("null").Value)
        Assert.Null(server.Parameters("nothing").Value)
        ' An exception value is rebuilt as a new exception whose message is prefixed with "Server
        ' exception" and the original type name.
        Assert.Equal("Server exception [System.InvalidOperationException]: boom", DirectCast(server.Parameters("error").Value, Exception).Message)
    End Sub

End Class

Public Class BaseResultsTests

    <Fact>
    Public Sub ServerException_ReachesTheClient_WithItsMessageAndInnerMessage()
        Dim results As New ExecuteNonQueryResults()
        ' The inner exception is included so the test can show that its message arrives without
        ' the prefix the outer message gets.
        results.SetException(New InvalidOperationException("outer", New ArgumentException("inner")))

        Dim received = ExecuteNonQueryResults.CreateFromStream(ReaderOf(ToBytes(Sub(w) results.WriteDataToStream(w, "wire"))), "wire")

        Assert.True(received.ExceptionThrown)
        Assert.Equal("Server exception [System.InvalidOperationException]: outer", received.ExceptionObject.Message)
        Assert.Equal("inner", received.ExceptionObject.InnerException.Message)
    End Sub

    ''' <summary>
    ''' The test runs once with no serialization and once with streaming serialization; records
    ''' affected and the output parameter must come back under both.
    ''' </summary>
    <Theory>
    <InlineData(SerializationType.None)>
    <InlineData(SerializationType.StreamingSerialization)>
    Public Sub OutputParameters_SurviveInEitherFieldOrder(type As SerializationType)
        Dim orderKey As String = "order " & type.ToString()
        RequestProcessor.SetSerializationType(orderKey, type)
        Dim command As New NpgsqlCommand()
        command.Parameters.Add(New NpgsqlParameter("in", 1))
        command.Parameters.Add(New NpgsqlParameter("out", DbType.String) With {.Direction = ParameterDirection.Output, .Value = "back"})
        Dim results As New ExecuteNonQueryResults()
        results.SetRecordsAffected(5)
        ' Only the "out" parameter should be carried back, and Assert.Single below shows that the
        ' input-only "in" parameter is left out.
        results.SetOutputParameters(command)

        Dim received = ExecuteNonQueryResults.CreateFromStream(ReaderOf(ToBytes(Sub(w) results.WriteDataToStream(w, orderKey))), orderKey)

        Assert.Equal(5, received.RecordsAffected)
        Dim output = Assert.Single(received.GetOutputParameters())
        Assert.Equal("out", output.ParameterName)
        ' The value is compared after CStr because the reader hands it back as an Object.
        Assert.Equal("back", CStr(output.Value))
    End Sub

End Class
