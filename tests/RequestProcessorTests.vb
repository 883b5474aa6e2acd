''' <summary>
''' Tests RequestProcessor by sending each request through Host, which turns it into bytes for the
''' server and turns the results back into bytes for the client. The tests cover each kind of
''' execute call, transactions and their timer, forwarding to peer servers, and serialization types.
''' The processor's settings are shared and tests run one at a time, so Dispose resets them after
''' each test. Scalar and Reader follow the same Send pattern as Host.NonQuery, and Forward and
''' AddPeers stand in for other servers.
''' </summary>
Public Class RequestProcessorTests
    Implements IDisposable

    ''' <summary>
    ''' Holds one entry per Forward call, as the target server, a space, then the request bytes in
    ''' Base64, so the tests can check both the order of peers and that each peer got the same
    ''' bytes.
    ''' </summary>
    Private ReadOnly _Calls As New List(Of String)

    ''' <summary>RequestProcessor's settings are shared, so each test puts them back.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
#Disable Warning BC40000
        RequestProcessor.UseCustomDataSerializer = False
#Enable Warning BC40000
        ' Back to None, which GetSerializationType also gives for a key that has not been set.
        RequestProcessor.SetSerializationType(Key, SerializationType.None)
        ' Undoes the one-unit timeout set by the timer test, so transactions in later tests are
        ' not rolled back early.
        RequestProcessor.TransactionTimeouts(Key) = Info.TransactionTimeout
        RequestProcessor.OtherServers.Clear()
        RequestProcessor.RequestForwarder = Nothing
        RequestProcessor.ReaderCreator = Nothing
    End Sub

    ''' <summary>
    ''' A transaction key of Nothing makes the command non-transactional, because Describe passes
    ''' that key to the descriptor.
    ''' </summary>
    Private Function Scalar(text As String, Optional transactionKey As String = Nothing) As ExecuteScalarResults
        Return Send(New ExecuteScalarParams(Describe(text, transactionKey), Key),
                    Function(raw) RequestProcessor.ExecuteScalar(ExecuteScalarParams.CreateFromStream(ReaderOf(raw), Key), Client, Key),
                    AddressOf ExecuteScalarResults.CreateFromStream)
    End Function

    Private Function Reader(text As String, Optional transactionKey As String = Nothing) As ExecuteReaderResults
        Return Send(New ExecuteReaderParams(Describe(text, transactionKey), Key),
                    Function(raw) RequestProcessor.ExecuteReader(ExecuteReaderParams.CreateFromStream(ReaderOf(raw), Key), Client, Key),
                    AddressOf ExecuteReaderResults.CreateFromStream)
    End Function

    <Fact>
    Public Sub ExecuteNonQuery_InsertsTheRow()
        Sql("DROP TABLE IF EXISTS nq; CREATE TABLE nq (id int, name text, at timestamptz)")

        ' The DateTime parameter relies on the legacy timestamp switch that Host sets before the
        ' first connection.
        Dim results = NonQuery(Describe("INSERT INTO nq VALUES (@id, @name, @at)", Nothing, New NpgsqlParameter("id", 7), New NpgsqlParameter("name", "seven"),
                                        New NpgsqlParameter("at", DbType.DateTime) With {.Value = New Date(2026, 5, 6, 7, 8, 9)}))

        Assert.False(results.ExceptionThrown)
        Assert.Equal(1, results.RecordsAffected)
        Assert.Equal("seven", CStr(Sql("SELECT name FROM nq WHERE id = 7")))
        ' Reading the stored value back as formatted text checks the clock time itself, 07:08:09,
        ' without building a Date on the client.
        Assert.Equal("2026-05-06 07:08:09", CStr(Sql("SELECT to_char(at, 'YYYY-MM-DD HH24:MI:SS') FROM nq WHERE id = 7")))
    End Sub

    <Fact>
    Public Sub TransactionalRequest_WithoutBegin_GivesError()
        ' No Begin was sent for this key, so the server reports the error inside the results
        ' instead of throwing out of the call.
        Dim results = NonQuery(Describe("SELECT 1", "never begun"))

        Assert.True(results.ExceptionThrown)
        Assert.Contains("has not been started", results.ExceptionObject.Message)
    End Sub

    <Fact>
    Public Sub ExecuteScalar_GivesFirstColumnOfFirstRow_OrNothing()
        ' Only the first column of the first row counts, so the second column 'x' and the second
        ' row 7 are ignored.
        Assert.Equal("42", Scalar("SELECT n, 'x' FROM (VALUES (42), (7)) v(n)").ReturnValue.ToString())
        ' A query with no rows gives Nothing, while the next line shows that a row whose value is
        ' NULL gives DBNull.Value.
        Assert.Null(Scalar("SELECT 1 WHERE false").ReturnValue)
        Assert.Same(DBNull.Value, Scalar("SELECT NULL").ReturnValue)
    End Sub

    <Fact>
    Public Sub ExecuteReader_GivesTheRowsToTheClientsReader()
        Sql("DROP TABLE IF EXISTS rd; CREATE TABLE rd (id int, name text, note text, at timestamp);" &
            "INSERT INTO rd VALUES (1, 'one', NULL, '2026-01-02 03:04:05'), (2, 'two', 'x', '2026-06-07 08:09:10.25')")

        Dim rows As EnterpriseDataReader = Reader("SELECT id, name, note, at, id = 1 AS first, md5(name)::uuid AS code FROM rd ORDER BY id").ReturnReader

        Assert.Equal(6, rows.FieldCount)
        Assert.Equal("name", rows.GetName(1))
        ' Column lookup ignores case, so "AT" finds "at" at position 3.
        Assert.Equal(3, rows.GetOrdinal("AT"))
        Assert.True(rows.Read())
        Assert.Equal(1, rows.GetInt32(0))
        Assert.Equal("one", rows.GetString(1))
        Assert.True(rows.IsDBNull(2))
        Assert.Equal(New Date(2026, 1, 2, 3, 4, 5), rows.GetDateTime(3))
        Assert.True(rows.GetBoolean(4))
        ' The expected Guid is the one PostgreSQL builds from the md5 of 'one'.
        Assert.Equal(New Guid("f97c5d29-941b-fb1b-2fda-b0874906ab82"), rows.GetGuid(5))
        Assert.True(rows.Read())
        Assert.False(rows.GetBoolean(4))
        ' The stored .25 seconds comes back as 250 milliseconds.
        Assert.Equal(New Date(2026, 6, 7, 8, 9, 10, 250), rows.GetDateTime(3))
        Assert.Equal("x", CStr(rows("note")))
        Assert.False(rows.Read())
    End Sub

    <Theory>
    <InlineData(SerializationType.None)>
    <InlineData(SerializationType.CustomDataSerialization)>
    <InlineData(SerializationType.StreamingSerialization)>
    Public Sub ExecuteDataTable_InEachSerializationType(type As SerializationType)
        RequestProcessor.SetSerializationType(Key, type)
        ' Npgsql fills an output parameter from the column of the same name in the first row, so
        ' "total" should come back as 1 * 10.
        Dim output As New NpgsqlParameter("total", DbType.Int32) With {.Direction = ParameterDirection.Output}

        Dim results = Send(New ExecuteDataTableParams(Describe("SELECT n, n * 10 AS total, DATE '2026-03-04' + n AS d FROM (VALUES (1), (2)) v(n)", Nothing, output), Key),
                           Function(raw) RequestProcessor.ExecuteDataTable(ExecuteDataTableParams.CreateFromStream(ReaderOf(raw), Key), Key),
                           AddressOf ExecuteDataTableResults.CreateFromStream)

        Assert.Equal(2, results.ReturnTable.Rows.Count)
        ' The second row has n = 2, so total is 20 and d is 2026-03-04 plus 2 days.
        Assert.Equal(20, CInt(results.ReturnTable.Rows(1)("total")))
        Assert.Equal(New Date(2026, 3, 6), results.ReturnTable.Rows(1)("d"))
        Assert.Equal(10, CInt(results.GetOutputParameters().Single().Value))
    End Sub

    <Theory>
    <InlineData(SerializationType.None)>
    <InlineData(SerializationType.CustomDataSerialization)>
    <InlineData(SerializationType.StreamingSerialization)>
    Public Sub ExecuteDataSet_GivesATablePerResultSet(type As SerializationType)
        RequestProcessor.SetSerializationType(Key, type)

        ' Two statements in one command give two result sets: the first has the rows 1 and 2, the
        ' second has the single row ('x', 3).
        Dim results = Send(New ExecuteDataSetParams(Describe("SELECT 1 AS a UNION ALL SELECT 2; SELECT 'x' AS b, 3 AS c", Nothing), Key),
                           Function(raw) RequestProcessor.ExecuteDataSet(ExecuteDataSetParams.CreateFromStream(ReaderOf(raw), Key), Key),
                           AddressOf ExecuteDataSetResults.CreateFromStream)

        Assert.Equal(2, results.ReturnSet.Tables.Count)
        Assert.Equal(2, results.ReturnSet.Tables(0).Rows.Count)
        Assert.Equal("x", CStr(results.ReturnSet.Tables(1).Rows(0)("b")))
        Assert.Equal(3, CInt(results.ReturnSet.Tables(1).Rows(0)("c")))
        ' This overload opens its own connection with CloseConnection. If the reader is closed,
        ' the connection closes with it.
        Dim reader As IDataReader = Item.ExecuteReader(New NpgsqlCommand("SELECT 1"))
        ' Checks that setting the return data for custom serialization closes the reader it was
        ' given.
        Call New ExecuteDataSetResults().SetReturnDataForCustomSerialization(reader)
        Assert.True(reader.IsClosed)
    End Sub

    <Theory>
    <InlineData(SerializationType.None)>
    <InlineData(SerializationType.StreamingSerialization)>
    Public Sub ExecuteStreamingReader_ReadsEveryResultSet(type As SerializationType)
        ' CustomDataSerialization is not among the cases for this test.
        RequestProcessor.SetSerializationType(Key, type)
        ' Holds the client's reader so the last assert can check that every byte of the response
        ' was read.
        Dim wire As BinaryReader = Nothing

        Dim data = Send(New ExecuteStreamingReaderParams(Describe("SELECT 1 AS a UNION ALL SELECT 2; SELECT 'x' AS b", Nothing), Key),
                        Function(raw) RequestProcessor.ExecuteStreamingReader(ExecuteStreamingReaderParams.CreateFromStream(ReaderOf(raw), Key), Key),
                        Function(r As BinaryReader, k As String)
                            wire = r
                            Return ExecuteStreamingReaderResults.CreateFromStream(r, k)
                        End Function).ReturnData

        ' NextResultSet must be called once before the first Read, to move onto the first set.
        Assert.True(data.NextResultSet())
        Assert.True(data.Read())
        Assert.Equal(1, data.GetValue(Of Integer)("a"))
        Assert.True(data.Read())
        Assert.Equal(2, data.GetValue(Of Integer)("a"))
        Assert.False(data.Read())
        Assert.True(data.NextResultSet())
        Assert.True(data.Read())
        Assert.Equal("x", data.GetValue(Of String)("b"))
        Assert.False(data.Read())
        Assert.False(data.NextResultSet())
        Assert.Equal(wire.BaseStream.Length, wire.BaseStream.Position)
    End Sub

    <Fact>
    Public Sub Transactions_CommitKeeps_RollbackDrops_RequestsInsideSeeTheirRows()
        Sql("DROP TABLE IF EXISTS tx; CREATE TABLE tx (id int)")

        Assert.False(Transaction("keep", TransactionAction.Begin).ExceptionThrown)
        Assert.Equal(1, NonQuery(Describe("INSERT INTO tx VALUES (1)", "keep")).RecordsAffected)
        Assert.Equal("1", Scalar("SELECT count(*) FROM tx", "keep").ReturnValue.ToString())
        Assert.True(Reader("SELECT id FROM tx", "keep").ReturnReader.Read())
        ' Sql uses a separate connection, and it sees no rows while "keep" is still open.
        Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM tx")))
        Assert.False(Transaction("keep", TransactionAction.Commit).ExceptionThrown)
        Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM tx")))

        Transaction("drop", TransactionAction.Begin, IsolationLevel.Serializable)
        ' The raw text of the returned value has the setting in quotes, which shows that Begin
        ' used the level it was given.
        Assert.Equal("""serializable""", CStr(Scalar("SHOW transaction_isolation", "drop").ReturnValue.GetRawText()))
        NonQuery(Describe("INSERT INTO tx VALUES (2)", "drop"))
        Assert.False(Transaction("drop", TransactionAction.Rollback).ExceptionThrown)
        Assert.Equal(1L, CLng(Sql("SELECT count(*) FROM tx")))

        ' Commit removed the key, so a second commit for "keep" finds nothing to end.
        Dim again = Transaction("keep", TransactionAction.Commit)
        Assert.True(again.ExceptionThrown)
        Assert.Contains("has not been started", again.ExceptionObject.Message)
    End Sub

    <Fact>
    Public Sub TransactionLeftOpen_IsRolledBackByItsTimer()
        Sql("DROP TABLE IF EXISTS tt; CREATE TABLE tt (id int)")
        ' Cuts the timeout for this data source to 1, so the open transaction expires almost at
        ' once.
        RequestProcessor.TransactionTimeouts(Key) = 1
        Transaction("slow", TransactionAction.Begin)
        NonQuery(Describe("INSERT INTO tt VALUES (1)", "slow"))

        ' The data source stores the transaction under the client's Guid text followed by the
        ' request's key. The wait gives the timer up to 10000 milliseconds to remove it.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not Item.Transactions.ContainsKey(Client.ToString() & "slow"), 10000))
        Assert.True(Transaction("slow", TransactionAction.Commit).ExceptionThrown)
        ' The timer rolled back, so the insert made inside "slow" is gone.
        Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM tt")))
    End Sub

    ''' <summary>A peer that records each call; only peerB holds the transaction.</summary>
    Private Sub Forward(request() As Byte, targetServer As String, ByRef response() As Byte, ByRef wasHandled As Boolean)
        ' Records the call whether or not this peer takes it.
        _Calls.Add(targetServer & " " & Convert.ToBase64String(request))
        ' peerA declines, so the processor has to try the next peer in the list.
        wasHandled = targetServer = "peerB"
        If wasHandled Then
            Dim answer As New ExecuteNonQueryResults()
            ' 42 cannot come from this server's database, so the test can tell the answer came
            ' from the peer.
            answer.SetRecordsAffected(42)
            response = ToBytes(Sub(w) answer.WriteDataToStream(w, Key))
        End If
    End Sub

    Private Sub AddPeers()
        RequestProcessor.OtherServers.AddRange({"peerA", "peerB"})
        RequestProcessor.RequestForwarder = AddressOf Forward
        ' Gives the processor a plain BinaryReader over a peer's response, matching how ToBytes
        ' wrote it.
        RequestProcessor.ReaderCreator = Function(stream, dsKey) New BinaryReader(stream)
    End Sub

    <Fact>
    Public Sub TransactionNotHeldHere_GoesToThePeersInOrder_UnlessItCameFromAPeer()
        AddPeers()
        Dim request As New ExecuteNonQueryParams(Describe("INSERT INTO elsewhere VALUES (1)", "remote"), Key)
        Dim raw = ToBytes(Sub(w) request.WriteDataToStream(w, Key))
        Dim received = ExecuteNonQueryParams.CreateFromStream(ReaderOf(raw), Key)

        ' The False argument marks a client request: "remote" is not held here, so peerA gets the
        ' raw bytes first, then peerB, which answers with 42.
        Assert.Equal(42, RequestProcessor.ExecuteNonQuery(received, Client, False, raw, Key).RecordsAffected)
        Assert.Equal({"peerA " & Convert.ToBase64String(raw), "peerB " & Convert.ToBase64String(raw)}, _Calls)

        _Calls.Clear()
        ' Passing True marks the same request as coming from a peer. Peers are then never asked,
        ' and the missing transaction becomes an error.
        Assert.True(RequestProcessor.ExecuteNonQuery(received, Client, True, raw, Key).ExceptionThrown)
        Assert.Empty(_Calls)
    End Sub

    <Fact>
    Public Sub CommitFromAPeer_ForATransactionNotHeld_IsNotForwarded()
        AddPeers()
        Dim request As New TransactionActionParams(Key, "remote", TransactionAction.Commit, IsolationLevel.ReadCommitted)
        Dim raw = ToBytes(Sub(w) request.WriteDataToStream(w, Key))

        ' With True, the commit for a transaction held nowhere here fails locally instead of going
        ' around the peers.
        Dim results = RequestProcessor.HandleTransactionAction(TransactionActionParams.CreateFromStream(ReaderOf(raw), Key), Client, True, raw, Key)

        Assert.True(results.ExceptionThrown)
        Assert.Contains("has not been started", results.ExceptionObject.Message)
        Assert.Empty(_Calls)
    End Sub

    <Fact>
    Public Sub SerializationType_IsPerKey_AndTheObsoleteSwitchMakesEveryKeyCustom()
        RequestProcessor.SetSerializationType(Key, SerializationType.StreamingSerialization)
        Assert.Equal(SerializationType.StreamingSerialization, RequestProcessor.GetSerializationType(Key))
        ' A key that was never set gives None.
        Assert.Equal(SerializationType.None, RequestProcessor.GetSerializationType("unknown"))

#Disable Warning BC40000
        ' The switch is obsolete, so its warning is turned off around it. Dispose turns it back
        ' off.
        RequestProcessor.UseCustomDataSerializer = True
#Enable Warning BC40000

        Assert.Equal(SerializationType.CustomDataSerialization, RequestProcessor.GetSerializationType(Key))
        ' With the switch on, even the unset key gives CustomDataSerialization, so the switch
        ' takes precedence over the per-key setting.
        Assert.Equal(SerializationType.CustomDataSerialization, RequestProcessor.GetSerializationType("unknown"))
    End Sub

End Class
