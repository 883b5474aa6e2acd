Imports System.Collections.Concurrent
Imports System.Data.Common

Namespace Global.VelmeNex.StrataFrame.Data

    ''' <summary>
    ''' One database that requests run against. Connections, commands, parameters and adapters
    ''' all come from the provider factory, so the item works with any ADO.NET provider.
    ''' </summary>
    Public Class DbDataSourceItem

        Private _DataSourceKey As String
        Private _ConnectionString As String
        Private _Factory As DbProviderFactory

        ''' <summary>
        ''' Open transactions by key. Each holds its own connection until it is committed or
        ''' rolled back; the timeout timer ends them from another thread.
        ''' </summary>
        Private _Transactions As New ConcurrentDictionary(Of String, DbTransaction)

        Public Sub New(ByVal dataSourceKey As String, ByVal connectionString As String, ByVal factory As DbProviderFactory)
            _DataSourceKey = dataSourceKey
            _ConnectionString = connectionString
            _Factory = factory
        End Sub

        Public ReadOnly Property DataSourceKey() As String
            Get
                Return _DataSourceKey
            End Get
        End Property

        Public ReadOnly Property Transactions() As ConcurrentDictionary(Of String, DbTransaction)
            Get
                Return _Transactions
            End Get
        End Property

#Region " Commands and Parameters "

        Public Function CreateBlankDbCommand() As DbCommand
            Return _Factory.CreateCommand()
        End Function

        Public Function CreateBlankDbParameter() As DbParameter
            Return _Factory.CreateParameter()
        End Function

        ''' <summary>
        ''' The native type of a parameter is its DbType as an Integer.
        ''' </summary>
        Public Function GetNativeDbType(ByVal parameter As DbParameter) As Integer
            Return CInt(parameter.DbType)
        End Function

        Public Sub SetParameterNativeType(ByVal parameter As DbParameter, ByVal nativeType As Integer)
            parameter.DbType = CType(nativeType, DbType)
        End Sub

#End Region

#Region " Execution "

        Private Function CreateConnection() As DbConnection
            Dim connection As DbConnection = _Factory.CreateConnection()
            connection.ConnectionString = _ConnectionString
            Return connection
        End Function

        Private Function OpenConnection() As DbConnection
            Dim connection As DbConnection = CreateConnection()
            connection.Open()
            Return connection
        End Function

        ''' <summary>
        ''' Puts the command on the transaction's connection when it is transactional, else on
        ''' a newly opened connection.
        ''' </summary>
        Private Sub PrepareCommand(ByVal command As DbCommand, ByVal isTransactional As Boolean, ByVal transactionKey As String)
            If isTransactional Then
                Dim transaction As DbTransaction = _Transactions(transactionKey)
                command.Connection = transaction.Connection
                command.Transaction = transaction
            Else
                command.Connection = OpenConnection()
            End If
        End Sub

        ''' <summary>
        ''' Runs on a connection of its own, which closes when the reader is closed, or at once
        ''' when the command fails.
        ''' </summary>
        Public Function ExecuteReader(ByVal command As DbCommand) As IDataReader
            command.Connection = OpenConnection()
            Try
                Return command.ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                command.Connection.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The caller closes the command's connection after a non-transactional reader.
        ''' </summary>
        Public Function ExecuteReader(ByVal command As DbCommand, ByVal isTransactional As Boolean, ByVal transactionKey As String) As IDataReader
            PrepareCommand(command, isTransactional, transactionKey)
            Return command.ExecuteReader()
        End Function

        Public Function ExecuteNonQuery(ByVal command As DbCommand, ByVal isTransactional As Boolean, ByVal transactionKey As String) As Integer
            Return Execute(command, isTransactional, transactionKey, Function(c) c.ExecuteNonQuery())
        End Function

        Public Function ExecuteScalar(ByVal command As DbCommand, ByVal isTransactional As Boolean, ByVal transactionKey As String) As Object
            Return Execute(command, isTransactional, transactionKey, Function(c) c.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Runs the command and closes a connection that it opened for it.
        ''' </summary>
        Private Function Execute(Of T)(ByVal command As DbCommand, ByVal isTransactional As Boolean, ByVal transactionKey As String, ByVal run As Func(Of DbCommand, T)) As T
            PrepareCommand(command, isTransactional, transactionKey)
            Try
                Return run(command)
            Finally
                If Not isTransactional Then command.Connection.Dispose()
            End Try
        End Function

        Public Function GetDataSet(ByVal command As DbCommand) As DataSet
            Dim dataSet As New DataSet()
            CreateAdapter(command).Fill(dataSet)
            Return dataSet
        End Function

        ''' <summary>
        ''' Fills a table of the given name; Nothing gives the adapter's default name, "Table".
        ''' </summary>
        Public Function GetDataTable(ByVal command As DbCommand, ByVal tableName As String) As DataTable
            Dim table As New DataTable(If(tableName, "Table"))
            CreateAdapter(command).Fill(table)
            Return table
        End Function

        ''' <summary>
        ''' The command gets a closed connection, which the adapter opens for the fill and
        ''' closes after it.
        ''' </summary>
        Private Function CreateAdapter(ByVal command As DbCommand) As DbDataAdapter
            Dim adapter As DbDataAdapter = _Factory.CreateDataAdapter()
            command.Connection = CreateConnection()
            adapter.SelectCommand = command
            Return adapter
        End Function

#End Region

#Region " Transactions "

        Public Sub TransactionBegin(ByVal transactionKey As String, ByVal isolationLevel As IsolationLevel)
            Dim connection As DbConnection = OpenConnection()
            Try
                If Not _Transactions.TryAdd(transactionKey, connection.BeginTransaction(isolationLevel)) Then
                    Throw New InvalidOperationException("The transaction '" & transactionKey & "' has already been started.")
                End If
            Catch
                connection.Dispose()
                Throw
            End Try
        End Sub

        Public Sub TransactionCommit(ByVal transactionKey As String)
            EndTransaction(transactionKey, True)
        End Sub

        Public Sub TransactionRollback(ByVal transactionKey As String)
            EndTransaction(transactionKey, False)
        End Sub

        ''' <summary>
        ''' Whoever removes the key ends the transaction, so a timer and a client never end the
        ''' same one twice.
        ''' </summary>
        Private Sub EndTransaction(ByVal transactionKey As String, ByVal commit As Boolean)
            Dim transaction As DbTransaction = Nothing
            If Not _Transactions.TryRemove(transactionKey, transaction) Then
                Throw New InvalidOperationException("The transaction '" & transactionKey & "' has not been started.")
            End If

            Dim connection As DbConnection = transaction.Connection
            Try
                If commit Then
                    transaction.Commit()
                Else
                    transaction.Rollback()
                End If
            Finally
                connection.Dispose()
            End Try
        End Sub

#End Region

    End Class

End Namespace
