Imports System.Collections.Generic
Imports System.IO
Imports System.Data
Imports System.Data.Common
Imports System.ComponentModel

''' <summary>
''' Runs client requests against configured data sources. Each method catches failures into its
''' results object instead of throwing, so a response can always be serialized back to the client.
''' </summary>
Public NotInheritable Class RequestProcessor

    '/// <summary>Creates a new instance of this class.</summary>
    Private Sub New()
        MyBase.New()
    End Sub

#Region " Member Variables and Properties "

#Region " Special Server Management Member Variables and Properties "

    ''' <summary>
    ''' Sends the raw request bytes to one peer. It sets wasHandled when that peer held the
    ''' transaction, and response then carries the peer's serialized results.
    ''' </summary>
    Public Delegate Sub ForwardRequestHandler(ByVal request() As Byte, ByVal targetServer As String, ByRef response() As Byte, ByRef wasHandled As Boolean)

    ''' <summary>
    ''' Peers are tried in list order when a request names a transaction this server does not hold.
    ''' The first peer that handles it wins.
    ''' </summary>
    Private Shared _OtherServers As New List(Of String)
    Private Shared _ReaderCreator As CreateStreamReaderHandler
    Private Shared _RequestForwarder As ForwardRequestHandler

    Public Shared ReadOnly Property OtherServers() As List(Of String)
        Get
            Return _OtherServers
        End Get
    End Property

    Public Shared Property ReaderCreator() As CreateStreamReaderHandler
        Get
            Return _ReaderCreator
        End Get
        Set(ByVal value As CreateStreamReaderHandler)
            _ReaderCreator = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a reader over a peer's response bytes for the given data source, so forwarded results
    ''' are parsed the same way a local response would be.
    ''' </summary>
    Public Delegate Function CreateStreamReaderHandler(ByVal stream As MemoryStream, ByVal dsKey As String) As BinaryReader

    Public Shared Property RequestForwarder() As ForwardRequestHandler
        Get
            Return _RequestForwarder
        End Get
        Set(ByVal value As ForwardRequestHandler)
            _RequestForwarder = value
        End Set
    End Property

#End Region

#Region " Transaction Member Variables and Properties "

    ' The following dictionary contains the transaction timeout that will be set in database transactions for each of the data source keys
	Private Shared _TransactionTimeouts As New Dictionary(Of String, Integer)
	''' <summary>
	''' Keyed by the combined client and transaction key. This dictionary is also the lock for all
	''' timer work, including the timeout callback.
	''' </summary>
	Private Shared _TransactionTimers As New Dictionary(Of String, System.Threading.Timer)

	''' <summary>
	''' Timer callback for a transaction left open past its timeout. It takes the same lock as
	''' commit and rollback, so a timed cleanup and an explicit end never interleave. A rollback
	''' failure is ignored because the transaction may already have ended.
	''' </summary>
	Private Shared Sub CleanupTransaction(ByVal state As Object)

		SyncLock _TransactionTimers

			Dim t As TransactionCleanupParams = DirectCast(state, TransactionCleanupParams)

			' Check to see if the transaction is still in the collection
			If DataBasics.DataSources.Item(t.DsKey).Transactions.ContainsKey(t.TransKey) Then
				Try

					' Roll back the transaction in the database
					DataBasics.DataSources.Item(t.DsKey).TransactionRollback(t.TransKey)

				Catch
					' We do not care if the transaction is already committed or rolled back when the timer performs the cleanup
				End Try
			End If

			' Remove the timer from our list
			If _TransactionTimers.ContainsKey(t.TransKey) Then _TransactionTimers.Item(t.TransKey).Dispose()
			_TransactionTimers.Remove(t.TransKey)

		End SyncLock

	End Sub

    ''' <summary>
    ''' State handed to the timer: the data source holding the transaction and its combined client
    ''' and transaction key.
    ''' </summary>
    Private Class TransactionCleanupParams

        Public Sub New(ByVal dsKey As String, ByVal transKey As String)
            _DsKey = dsKey
            _TransKey = transKey
        End Sub

        Public ReadOnly Property DsKey() As String
            Get
                Return _DsKey
            End Get
        End Property
        Private _DsKey As String

        Public ReadOnly Property TransKey() As String
            Get
                Return _TransKey
            End Get
        End Property
        Private _TransKey As String
    End Class

#End Region

    ''' <summary>
    ''' Timeout in seconds per data source key. The Begin action indexes this directly, so an entry
    ''' must exist for any data source that starts transactions.
    ''' </summary>
    Public Shared ReadOnly Property TransactionTimeouts() As Dictionary(Of String, Integer)
		Get
			Return _TransactionTimeouts
		End Get
	End Property

#Region " Serialization Member Variables and Methods "

    ' UseCustomDataSerializer is now deprecated.  SerializatoinType is now stored per-datasource in the _SerializationTypes dictionary below.
    ' When set to True, GetSerializationType() returns CustomDataSerialization for every datasource.
    <Obsolete("This property has been deprecated.  Use the GetSerializationType() and SetSerializationType() methods instead.", False)>
    Public Shared Property UseCustomDataSerializer() As Boolean
        Get
            Return _UseCustomDataSerializer
        End Get
        Set(ByVal value As Boolean)
            _UseCustomDataSerializer = value
        End Set
    End Property
    Private Shared _UseCustomDataSerializer As Boolean = False

    ' UseStreamingSerializer is now deprecated.  SerializatoinType is now stored per-datasource in the _SerializationTypes dictionary below.
    Private Shared _UseStreamingSerializer As Boolean = False

    ''' <summary>This method gets the serialization type for the specified data source key.</summary>
    ''' <param name="dataSourceKey">The data source key for which to get the serialization type.</param>
    ''' <returns>A <see cref="SerializationType">SerializationType</see> indicating what serialization type is being used for the specified data source key.</returns>
    Public Shared Function GetSerializationType(dataSourceKey As String) As SerializationType

        ' Get the serialization type for the data source key
        If _UseCustomDataSerializer Then
            ' If the deprecated property is set to True
            ' then the user wants custom data serialization
            Return SerializationType.CustomDataSerialization
        End If

        ' Return the serialization type from the dictionary for the specified data source key
        ' The dictionary should not change after initialization
        ' so locking shouldn't be needed here, except we do it for safety and correctness
        Dim retVal As SerializationType = SerializationType.None
        ' Both accessors lock on the dictionary itself, so reads never overlap a
        ' SetSerializationType call.
        SyncLock _SerializationTypes

            If _SerializationTypes.TryGetValue(dataSourceKey, retVal) Then
                Return retVal

            End If

        End SyncLock

        ' Unknown keys fall back to None, which sends ExecuteDataSet and ExecuteDataTable down the
        ' plain DataSet or DataTable path.
        Return SerializationType.None

    End Function

    ''' <summary>This method sets the serialization type for the specified data source key.</summary>
    ''' <param name="dataSourceKey">The data source key for which to set the serialization type.</param>
    ''' <param name="serializationType">The <see cref="SerializationType">SerializationType</see> to set for the specified data source key.</param>
    Public Shared Sub SetSerializationType(dataSourceKey As String, serializationType As SerializationType)

        ' Do we have that data source key defined already?
        SyncLock _SerializationTypes
            If _SerializationTypes.ContainsKey(dataSourceKey) Then
                ' The key has been added. Just change the value
                _SerializationTypes(dataSourceKey) = serializationType

            Else
                ' The key hasn't been added yet. Add it to the dictionary
                _SerializationTypes.Add(dataSourceKey, serializationType)

            End If
        End SyncLock

    End Sub

    Private Shared _SerializationTypes As New Dictionary(Of String, SerializationType)

#End Region

#End Region

#Region " Request Methods "

#Region " Data Reading and Querying Methods "

    ''' <summary>
    ''' Runs the command in the form required by the data source's serialization type. Under
    ''' StreamingSerialization, the open reader and command pass to the results, which close the
    ''' reader after writing it out, so nothing here closes them.
    ''' </summary>
    Public Shared Function ExecuteDataSet(ByVal params As ExecuteDataSetParams, ByVal dataSourceKey As String) As ExecuteDataSetResults
        ' Create a new class to be used for the results
        Dim Results As New ExecuteDataSetResults()
        Dim Command As DbCommand = Nothing

        Try
            ' Create a new command
            Dim Item As DbDataSourceItem = DataBasics.DataSources.Item(params.RemoteDataSource)
            Command = Item.CreateBlankDbCommand()
            params.Command.SetPropertiesOnCommand(Command)

            ' Create the parameters
            Dim p As DbParameter

            For Each ParamValue As DbParameterDescriptor In params.Command.GetParameters()
                p = Item.CreateBlankDbParameter()
                ParamValue.SetPropertiesOnParameter(p, Item)
                Command.Parameters.Add(p)
            Next

            Select Case GetSerializationType(dataSourceKey)

                Case SerializationType.CustomDataSerialization
                    ' Execute the query
                    Using reader As System.Data.IDataReader = Item.ExecuteReader(Command)

                        ' Populate the current table with data from the reader
                        Results.SetReturnDataForCustomSerialization(reader)

                        ' Set the output parameters
                        Results.SetOutputParameters(Command)

                        reader.Close()

                    End Using

                Case SerializationType.StreamingSerialization
                    ' Set the results when returning the data from a stream is called
                    Results.SetReturnReaderForStreaming(Item.ExecuteReader(Command), Command)

                Case Else
                    ' Execute the query
                    Results.SetReturnSet(Item.GetDataSet(Command))

                    ' Set the output parameters
                    Results.SetOutputParameters(Command)

            End Select

        Catch ex As Exception
            Results.SetException(ex)
        End Try

        Return Results

    End Function

    ''' <summary>
    ''' Always streams, whatever serialization type is set. The reader stays open and belongs to the
    ''' results until they are written.
    ''' </summary>
    Public Shared Function ExecuteStreamingReader(ByVal params As ExecuteStreamingReaderParams, ByVal dataSourceKey As String) As ExecuteStreamingReaderResults
        ' Create a new class to be used for the results
        Dim Results As New ExecuteStreamingReaderResults()
        Dim Command As DbCommand = Nothing

        Try
            ' Create a new command
            Dim Item As DbDataSourceItem = DataBasics.DataSources.Item(params.RemoteDataSource)
            Command = Item.CreateBlankDbCommand()
            params.Command.SetPropertiesOnCommand(Command)

            ' Create the parameters
            Dim p As DbParameter

            For Each ParamValue As DbParameterDescriptor In params.Command.GetParameters()
                p = Item.CreateBlankDbParameter()
                ParamValue.SetPropertiesOnParameter(p, Item)
                Command.Parameters.Add(p)
            Next

            ' Set the results when returning the data from a stream is called
            Results.SetReturnReaderForStreaming(Item.ExecuteReader(Command), Command)

        Catch ex As Exception
            Results.SetException(ex)
        End Try

        Return Results

    End Function
    ''' <summary>
    ''' Follows the same three paths as ExecuteDataSet but returns a single table.
    ''' </summary>
    Public Shared Function ExecuteDataTable(ByVal params As ExecuteDataTableParams, ByVal dataSourceKey As String) As ExecuteDataTableResults
        Dim Results As New ExecuteDataTableResults()
		Dim Command As DbCommand = Nothing

		Try
            ' Create a new command
            Dim Item As DbDataSourceItem = DataBasics.DataSources.Item(params.RemoteDataSource)
            Command = Item.CreateBlankDbCommand()
			params.Command.SetPropertiesOnCommand(Command)

			' Create the parameters
			Dim p As DbParameter

			For Each ParamValue As DbParameterDescriptor In params.Command.GetParameters()
                p = Item.CreateBlankDbParameter()
                ParamValue.SetPropertiesOnParameter(p, Item)
				Command.Parameters.Add(p)
			Next

			Select Case GetSerializationType(dataSourceKey)

				Case SerializationType.CustomDataSerialization
					' Execute the query
					' Set the return table information for custom serialization (you do not care about the result's schema when you are using custom serialization)
					Results.SetReturnDataForCustomSerialization(Item.ExecuteReader(Command))

					' Set the output parameters
					Results.SetOutputParameters(Command)

				Case SerializationType.StreamingSerialization
					' Set the results when returning the data from a stream is called
					Results.SetReturnReaderForStreaming(Item.ExecuteReader(Command), Command)

				Case Else
					' Execute the query
					Results.SetReturnTable(Item.GetDataTable(Command, Nothing))

					' Set the output parameters
					Results.SetOutputParameters(Command)

			End Select

		Catch ex As Exception
			Results.SetException(ex)
		End Try

        Return Results

    End Function
    ''' <summary>
    ''' This overload counts as a server request, so a missing transaction fails locally and is
    ''' never forwarded.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal params As ExecuteNonQueryParams, ByVal clientGuid As Guid, ByVal dataSourceKey As String) As ExecuteNonQueryResults

        Return ExecuteNonQuery(params, clientGuid, True, Nothing, dataSourceKey)

    End Function
    ''' <summary>
    ''' Runs a non-query, inside the client's transaction when the command is transactional. A
    ''' missing transaction is first offered to each peer using the unchanged raw request. If no
    ''' peer handles it, or the call itself came from a peer, the request fails, which prevents
    ''' forwarding loops between servers.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal params As ExecuteNonQueryParams, ByVal clientId As Guid, ByVal isServerRequest As Boolean, ByVal rawRequest() As Byte, ByVal dataSourceKey As String) As ExecuteNonQueryResults
        ' Create a new class to be used for the results
        Dim Results As New ExecuteNonQueryResults()
        Dim Command As DbCommand
        Dim Item As DbDataSourceItem
        Dim p As DbParameter
        Dim newResponse() As Byte = Nothing

        Try
            ' Create a new command
            Item = DataBasics.DataSources.Item(params.RemoteDataSource)
            Command = Item.CreateBlankDbCommand()
            params.Command.SetPropertiesOnCommand(Command)

            ' Create the parameters
            For Each ParamValue As DbParameterDescriptor In params.Command.GetParameters()
                p = Item.CreateBlankDbParameter()
                ParamValue.SetPropertiesOnParameter(p, Item)
                Command.Parameters.Add(p)
            Next

            ' Execute the query
            ' Merge the clientId with the key to make it a client/transaction specific key
            If params.Command.IsTransactional AndAlso
                    Not Item.Transactions.ContainsKey($"{clientId}{params.Command.TransactionKey}") Then

                ' The lookup key is the client Guid in its default 36-character text followed by
                ' the transaction key, for example the Guid text then "Tx1". This is the same
                ' string that Begin stores.
                Dim wasHandled As Boolean

                ' Ignore the request if it was already a server-to-server request
                ' This should never happen, but just in case, we don't want a recurring loop here
                If Not isServerRequest AndAlso
                           _RequestForwarder IsNot Nothing Then
                    For Each server In _OtherServers
                        _RequestForwarder(rawRequest, server, newResponse, wasHandled)
                        If wasHandled Then
                            ' The peer's response is parsed and returned as is, so nothing from
                            ' the local command runs.
                            Return ExecuteNonQueryResults.CreateFromStream(_ReaderCreator(New MemoryStream(newResponse), params.RemoteDataSource), dataSourceKey)

                        End If
                    Next
                End If

                ' A transaction is required, but one doesn't exist, so throw an error
                Throw New InvalidOperationException("The transaction could not be committed because the transaction has not been started.")

            End If

            ' Get the number of affected rows and place it into the results
            Results.SetRecordsAffected(Item.ExecuteNonQuery(Command, params.Command.IsTransactional, $"{clientId}{params.Command.TransactionKey}"))

            ' Set the output parameters
            Results.SetOutputParameters(Command)

        Catch ex As Exception
            Results.SetException(ex)
        End Try

        Return Results

    End Function
    ''' <summary>
    ''' This overload counts as a server request, so a missing transaction fails locally and is
    ''' never forwarded.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal Params As ExecuteReaderParams, ByVal clientGuid As Guid, ByVal dataSourceKey As String) As ExecuteReaderResults

        Return ExecuteReader(Params, clientGuid, True, Nothing, dataSourceKey)

    End Function
    Public Shared Function ExecuteReader(ByVal params As ExecuteReaderParams, ByVal clientId As Guid, ByVal isServerRequest As Boolean, ByVal rawRequest() As Byte, ByVal dataSourceKey As String) As ExecuteReaderResults
        ' Create a new class to be used for the results
        Dim Results As New ExecuteReaderResults()
        Dim Command As DbCommand = Nothing
        Dim Item As DbDataSourceItem
        Dim p As DbParameter
        Dim reader As IDataReader = Nothing
        Dim newResponse() As Byte = Nothing

        Try
            ' Create a new command
            Item = DataBasics.DataSources.Item(params.RemoteDataSource)
            Command = Item.CreateBlankDbCommand()
            params.Command.SetPropertiesOnCommand(Command)

            ' Create the parameters
            For Each ParamValue As DbParameterDescriptor In params.Command.GetParameters()
                p = Item.CreateBlankDbParameter()
                ParamValue.SetPropertiesOnParameter(p, Item)
                Command.Parameters.Add(p)
            Next

            ' Execute the query
            ' Merge the clientId with the key to make it a client/transaction specific key
            If params.Command.IsTransactional AndAlso
                    Not Item.Transactions.ContainsKey($"{clientId}{params.Command.TransactionKey}") Then

                Dim wasHandled As Boolean

                If Not isServerRequest Then

                    For Each server In _OtherServers
                        _RequestForwarder(rawRequest, server, newResponse, wasHandled)
                        If wasHandled Then
                            Return ExecuteReaderResults.CreateFromStream(_ReaderCreator(New MemoryStream(newResponse), params.RemoteDataSource), dataSourceKey)

                        End If
                    Next
                End If

                ' A transaction is required, but one doesn't exist, so throw an error
                Throw New InvalidOperationException("The transaction could not be committed because the transaction has not been started.")

            End If

            ' The reader is closed right after being stored because output parameters are only
            ' filled once it is closed.
            reader = Item.ExecuteReader(Command, params.Command.IsTransactional, $"{clientId}{params.Command.TransactionKey}")

            ' Store the reader in the results
            Results.SetReturnReader(reader)

            ' Getting the reader closed so that the DataSource is populated with the OutputParameters
            reader.Close()

            ' Set the output parameters
            Results.SetOutputParameters(Command)

        Catch ex As Exception
            Results.SetException(ex)

        Finally
            ' A transactional command's connection belongs to the transaction and must stay open
            ' for later requests in it, so the connection is closed only for non-transactional
            ' commands.
            If Not Command Is Nothing Then
                If Not Command.Connection Is Nothing AndAlso
                        Not params.Command.IsTransactional Then

                    Command.Connection.Close()
                    Command.Connection.Dispose()

                End If
                ' Dispose of the reader
                If Not reader Is Nothing Then
                    reader.Dispose()
                    reader = Nothing
                End If
            End If
        End Try

        Return Results

    End Function
    ''' <summary>
    ''' This overload counts as a server request, so a missing transaction fails locally and is
    ''' never forwarded.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal Params As ExecuteScalarParams, ByVal clientGuid As Guid, ByVal dataSourceKey As String) As ExecuteScalarResults

        Return ExecuteScalar(Params, clientGuid, True, Nothing, dataSourceKey)

    End Function
	Public Shared Function ExecuteScalar(ByVal params As ExecuteScalarParams, ByVal clientId As Guid, ByVal isServerRequest As Boolean, ByVal rawRequest() As Byte, ByVal dataSourceKey As String) As ExecuteScalarResults
        ' Create a new class to be used for the results
        Dim Results As New ExecuteScalarResults()
        Dim Command As DbCommand
        Dim Item As DbDataSourceItem
        Dim p As DbParameter
        Dim newResponse() As Byte = Nothing

        Try
            ' Create a new command
            Item = DataBasics.DataSources.Item(params.RemoteDataSource)
            Command = Item.CreateBlankDbCommand()
            params.Command.SetPropertiesOnCommand(Command)

            ' Create the parameters
            For Each ParamValue As DbParameterDescriptor In params.Command.GetParameters()
                p = Item.CreateBlankDbParameter()
                ParamValue.SetPropertiesOnParameter(p, Item)
                Command.Parameters.Add(p)
            Next

            ' Execute the query
			' Merge the clientId with the key to make it a client/transaction specific key
			If params.Command.IsTransactional AndAlso
					Not Item.Transactions.ContainsKey($"{clientId}{params.Command.TransactionKey}") Then

				Dim wasHandled As Boolean

				' Ignore the request if it was already a server-to-server request
				' This should never happen, but just in case, we don't want a recurring loop here
				If Not isServerRequest Then
					For Each server In _OtherServers
						_RequestForwarder(rawRequest, server, newResponse, wasHandled)
						If wasHandled Then
							Return ExecuteScalarResults.CreateFromStream(_ReaderCreator(New MemoryStream(newResponse), params.RemoteDataSource), dataSourceKey)

						End If
					Next
				End If

				' A transaction is required, but one doesn't exist, so throw an error
				Throw New InvalidOperationException("The transaction could not be committed because the transaction has not been started.")

			End If

            ' Runs inside the client's transaction when the command is transactional, using the
            ' same combined key that was checked above.
            Results.SetReturnValue(Item.ExecuteScalar(Command, params.Command.IsTransactional, $"{clientId}{params.Command.TransactionKey}"))

            ' Set the output parameters
            Results.SetOutputParameters(Command)

        Catch ex As Exception
            Results.SetException(ex)
        End Try

        Return Results

    End Function

#End Region

#Region " Transaction Management Methods "

    ''' <summary>
    ''' This overload counts as a server request, so a missing transaction fails locally and is
    ''' never forwarded.
    ''' </summary>
    Public Shared Function HandleTransactionAction(ByVal params As TransactionActionParams, ByVal clientGuid As Guid, ByVal dataSourceKey As String) As TransactionActionResults

        Return HandleTransactionAction(params, clientGuid, True, Nothing, dataSourceKey)

	End Function
    Public Shared Function HandleTransactionAction(ByVal params As TransactionActionParams, ByVal clientGuid As Guid, ByVal isServerRequest As Boolean, ByVal rawRequest() As Byte, ByVal dataSourceKey As String) As TransactionActionResults
		' Create a new class to be used for the results
		Dim Results As New TransactionActionResults()
        Dim dsi As DbDataSourceItem
		Dim newResponse() As Byte = Nothing

		Try
			' Get a reference to the associated data source
            dsi = DataBasics.DataSources.Item(params.RemoteDataSource)

			' Check to see which action to take
			' NOTE: The request must contain the transaction key and action
			' The transaction key contains the GUID of the client so that each client
			' has its own independent list of transactions
			Select Case params.Action
				Case TransactionAction.Begin
					' Start the transaction using the specified IsolationLevel
                    Dim transKey As String = clientGuid.ToString() & params.TransactionKey
                    dsi.TransactionBegin(transKey, params.IsolationLevel)

					' Create a timer to rollback the transaction if it isn't committed or rolled back within the timeout period
					' Specify that the timer expects the transactionKey as the state
                    Dim t As New TransactionCleanupParams(params.RemoteDataSource, transKey)

					SyncLock _TransactionTimers
						' Timeout seconds become ticks; for example, 30 gives 300,000,000 ticks. An
						' infinite period makes the timer fire once.
						' Adding a key that is already present throws ArgumentException.
						_TransactionTimers.Add(t.TransKey, New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf CleanupTransaction), t, New TimeSpan(_TransactionTimeouts(params.RemoteDataSource) * TimeSpan.TicksPerSecond), System.Threading.Timeout.InfiniteTimeSpan))
					End SyncLock

				Case TransactionAction.Commit
					' Commit checks for the transaction locally first and forwards to peers only
					' when it is missing and the request did not come from a peer.
					If Not dsi.Transactions.ContainsKey(clientGuid.ToString() & params.TransactionKey) Then
						' A transaction is required, but one doesn't exist, so throw an error
						' locally or on another server
						Dim wasHandled As Boolean

						If Not isServerRequest Then
							For Each server In OtherServers
								_RequestForwarder(rawRequest, server, newResponse, wasHandled)
								If wasHandled Then
									Return TransactionActionResults.CreateFromStream(_ReaderCreator(New MemoryStream(newResponse), params.RemoteDataSource), dataSourceKey)

								End If
							Next
						End If

						Throw New InvalidOperationException("The transaction could not be committed because the transaction has not been started.")

					End If

                    dsi.TransactionCommit(clientGuid.ToString() & params.TransactionKey)

					' Turn off the timer for the transaction
					SyncLock _TransactionTimers
						' The timer is disposed before removal so its callback cannot roll back a
						' transaction that has just been committed. A timer that has fired already
						' removed itself.
						If _TransactionTimers.ContainsKey(clientGuid.ToString() & params.TransactionKey) Then _TransactionTimers.Item(clientGuid.ToString() & params.TransactionKey).Dispose()
						_TransactionTimers.Remove(clientGuid.ToString() & params.TransactionKey)
					End SyncLock

				Case TransactionAction.Rollback
					' Rollback checks for the transaction locally first and forwards to peers only
					' when it is missing and the request did not come from a peer.
					If Not dsi.Transactions.ContainsKey(clientGuid.ToString() & params.TransactionKey) Then
						' A transaction is required, but one doesn't exist, so throw an error
						' locally or on another server
						Dim wasHandled As Boolean

						If Not isServerRequest Then
							For Each server In OtherServers
								_RequestForwarder(rawRequest, server, newResponse, wasHandled)
								If wasHandled Then
									Return TransactionActionResults.CreateFromStream(_ReaderCreator(New MemoryStream(newResponse), params.RemoteDataSource), dataSourceKey)

								End If
							Next
						End If

						Throw New InvalidOperationException("The transaction could not be rolled back because the transaction has not been started.")

					End If

                    dsi.TransactionRollback(clientGuid.ToString() & params.TransactionKey)

					' Turn off the timer for the transaction
					SyncLock _TransactionTimers
						' The timer is disposed before removal so its callback cannot act on a
						' transaction that has already been rolled back. A timer that has fired
						' already removed itself.
						If _TransactionTimers.ContainsKey(clientGuid.ToString() & params.TransactionKey) Then _TransactionTimers.Item(clientGuid.ToString() & params.TransactionKey).Dispose()
						_TransactionTimers.Remove(clientGuid.ToString() & params.TransactionKey)
					End SyncLock

			End Select

		Catch ex As Exception
			Results.SetException(ex)
		End Try

        Return Results

	End Function

#End Region

#End Region

End Class
