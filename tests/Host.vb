<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the client and the host around RequestProcessor: registers the data source of
''' DataSources.config as the host does, and carries each request and its results as bytes.
''' </summary>
Public Module Host

    Public ReadOnly Client As Guid = Guid.NewGuid()
    Public ReadOnly Info As ServerDataSourceInfo = ServerDataSourceInfo.GetAllConfiguredDataSources(AppContext.BaseDirectory)(0)
    Public ReadOnly Key As String = Info.DataSourceKey
    Public ReadOnly Item As DbDataSourceItem = Register()

    Private Function Register() As DbDataSourceItem
        ' Npgsql takes DateTime parameters as SQL Server's provider does, before the first connection
        AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", True)
        Dim source As New DbDataSourceItem(Key, Info.ConnectionString, NpgsqlFactory.Instance)
        DataBasics.DataSources(Key) = source
        RequestProcessor.TransactionTimeouts(Key) = Info.TransactionTimeout
        Return source
    End Function

    ''' <summary>Runs SQL straight on the database, for setting up and checking tables.</summary>
    Public Function Sql(text As String) As Object
        Using connection As New NpgsqlConnection(Info.ConnectionString)
            connection.Open()
            Using command As New NpgsqlCommand(text, connection)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>The client's command; a transaction key of Nothing makes it non-transactional.</summary>
    Public Function Describe(text As String, transactionKey As String, ParamArray parameters() As DbParameter) As DbCommandDescriptor
        Dim command As New NpgsqlCommand(text)
        command.Parameters.AddRange(parameters)
        Return New DbCommandDescriptor(command, transactionKey IsNot Nothing, If(transactionKey, String.Empty), Item)
    End Function

    Public Function ToBytes(write As Action(Of BinaryWriter)) As Byte()
        Dim stream As New MemoryStream()
        write(New BinaryWriter(stream))
        Return stream.ToArray()
    End Function

    Public Function ReaderOf(bytes() As Byte) As BinaryReader
        Return New BinaryReader(New MemoryStream(bytes))
    End Function

    ''' <summary>
    ''' The client writes the request, the server serves its bytes and writes the results, and
    ''' the client reads them back.
    ''' </summary>
    Public Function Send(Of TResults)(request As BaseParams, serve As Func(Of Byte(), BaseResults), receive As Func(Of BinaryReader, String, TResults)) As TResults
        Dim results As BaseResults = serve(ToBytes(Sub(w) request.WriteDataToStream(w, Key)))
        Return receive(ReaderOf(ToBytes(Sub(w) results.WriteDataToStream(w, Key))), Key)
    End Function

    Public Function NonQuery(command As DbCommandDescriptor) As ExecuteNonQueryResults
        Return Send(New ExecuteNonQueryParams(command, Key),
                    Function(raw) RequestProcessor.ExecuteNonQuery(ExecuteNonQueryParams.CreateFromStream(ReaderOf(raw), Key), Client, Key),
                    AddressOf ExecuteNonQueryResults.CreateFromStream)
    End Function

    Public Function Transaction(transactionKey As String, action As TransactionAction, Optional level As IsolationLevel = IsolationLevel.ReadCommitted) As TransactionActionResults
        Return Send(New TransactionActionParams(Key, transactionKey, action, level),
                    Function(raw) RequestProcessor.HandleTransactionAction(TransactionActionParams.CreateFromStream(ReaderOf(raw), Key), Client, Key),
                    AddressOf TransactionActionResults.CreateFromStream)
    End Function

End Module
