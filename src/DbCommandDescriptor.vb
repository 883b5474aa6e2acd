''' <summary>Describes an IDbCommand in a serializable format to deliver to the server.</summary>
''' <remarks>This class sets the values on an existing IDbCommand rather than requiring
''' the IDbCommand to be created on the client and sent to the server.</remarks>
Public Class DbCommandDescriptor
  ''' <summary>The command text of the IDbCommand.</summary>
  Private _CommandText As String

  ''' <summary>The command timeout value of the IDbCommand.</summary>
  Private _CommandTimeout As Integer

  ''' <summary>The command type of the IDbCommand.</summary>
  Private _CommandType As System.Data.CommandType

  ''' <summary>A value indicating whether or not the command is part of a transaction.</summary>
  Private _IsTransactional As Boolean

  ''' <summary>The parameters of the IDbCommand.</summary>
  Private _Parameters() As DbParameterDescriptor

  ''' <summary>The key used to indicate the transaction this command is a part of.</summary>
  Private _TransactionKey As String

  ''' <summary>Creates a new instance of the DbCommandDescriptor class from extising command information.</summary>
  ''' <param name="Command">The IDbCommand object to get the values from.</param>
  ''' <param name="IsTransactional">A value indiciating whether or not the command is/should be enlisted in a transaction scope.</param>
  ''' <param name="TransactionKey">The key used to indicate the transaction this command is a part of.</param>
  ''' <param name="DataSource">The DbDataSourceItem object representing the database to which the command will execute against.</param>
  Public Sub New(ByVal Command As System.Data.Common.DbCommand,
                ByVal IsTransactional As Boolean,
                ByVal TransactionKey As String,
                ByVal DataSource As DbDataSourceItem)

    ' set the values on this instance
    _CommandText = Command.CommandText
    _CommandTimeout = Command.CommandTimeout
    _CommandType = Command.CommandType
    SetParameters(Command.Parameters, DataSource)
    _IsTransactional = IsTransactional
    _TransactionKey = TransactionKey
  End Sub

  ''' <summary>Creates a new instance of the DbCommandDescriptor class.</summary>
  Private Sub New()
    ' default constructor
  End Sub

  ''' <summary>Gets the command text to be used on the server.</summary>
  Public ReadOnly Property CommandText() As String
    Get
      Return _CommandText
    End Get
  End Property

  ''' <summary>Gets the command timeout to be used on the server.</summary>
  Public ReadOnly Property CommandTimeout() As Integer
    Get
      Return _CommandTimeout
    End Get
  End Property

  ''' <summary>Gets the command type to be used on the server.</summary>
  Public ReadOnly Property CommandType() As System.Data.CommandType
    Get
      Return _CommandType
    End Get
  End Property

  ''' <summary>Gets a value indicating whether or not the command is part of a transaction.</summary>
  Public ReadOnly Property IsTransactional() As Boolean
    Get
      Return _IsTransactional
    End Get
  End Property

  ''' <summary>Gets the transaction key used to indicate the transaction that this command is a part of.</summary>
  Public ReadOnly Property TransactionKey() As String
    Get
      Return _TransactionKey
    End Get
  End Property

  ''' <summary>Sets the collection of command parameters when initially creating an instance of this object.</summary>
  ''' <param name="parameters">A IDataParameterCollection containing the parameter objects to be serialized.</param>
  ''' <param name="dataSource">The DbDataSourceItem object representing the database to which the command will execute against.</param>
  Private Sub SetParameters(ByVal parameters As System.Data.Common.DbParameterCollection, ByVal dataSource As DbDataSourceItem)
    Dim paramList As System.Collections.Generic.List(Of DbParameterDescriptor) = New System.Collections.Generic.List(Of DbParameterDescriptor)(parameters.Count)
    Dim param As System.Data.Common.DbParameter

    ' Loop through each parameter
    For Each param In parameters
      paramList.Add(New DbParameterDescriptor(param, dataSource))
    Next

    ' Set the instance parameter array
    _Parameters = paramList.ToArray()
  End Sub

  ''' <summary>Creates a new instance of the DbCommandDescriptor class by extracting the relevant data from the input Stream.</summary>
  ''' <param name="reader">A BinaryReader to read from the stream.</param>
  ''' <param name="dataSourceKey">The key of the data source to be accessed by the command.</param>
  Friend Shared Function ReadDataFromStream(ByVal reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As DbCommandDescriptor
    Dim dc As DbCommandDescriptor = New DbCommandDescriptor
    Dim paramList As System.Collections.Generic.List(Of DbParameterDescriptor) = New System.Collections.Generic.List(Of DbParameterDescriptor)

    Try
      ' read from the stream and set the property values on this instance
      dc._CommandText = reader.ReadString
      dc._CommandTimeout = reader.ReadInt32
      dc._CommandType = CType(reader.ReadInt32, System.Data.CommandType)
      dc._IsTransactional = reader.ReadBoolean

      Dim count As Integer = reader.ReadInt32

      For i As Integer = 0 To count - 1
        paramList.Add(DbParameterDescriptor.ReadDataFromStream(reader, dataSourceKey))
      Next

      dc._Parameters = paramList.ToArray
      dc._TransactionKey = reader.ReadString

      Return dc
    Catch sysEx As System.Exception
      Throw New EnterpriseDataSourceException("An error occurred while rebuilding the command on the remote data source.", sysEx)
    End Try
  End Function

  ''' <summary>Write the current Command to the output Stream.</summary>
  ''' <param name="writer">The BinaryWriter to write the values to the stream.</param>
  ''' <param name="dataSourceKey">The key of the data source to be accessed by the command.</param>
  Friend Sub WriteDataToStream(ByVal writer As System.IO.BinaryWriter, ByVal dataSourceKey As String)
    writer.Write(_CommandText)
    writer.Write(_CommandTimeout)
    writer.Write(CInt(_CommandType))
    writer.Write(_IsTransactional)

    writer.Write(_Parameters.Length)

    For Each p As DbParameterDescriptor In _Parameters
      p.WriteDataToStream(writer, dataSourceKey)
    Next

    writer.Write(_TransactionKey)
  End Sub

  ''' <summary>Forces the current command text to timeout after the specified timeout value.</summary>
  ''' <param name="timeout">The amound of time (in seconds) before aborting the execution of the command.</param>
  Public Sub ForceCommandTimeout(ByVal timeout As Integer)
    _CommandTimeout = timeout
  End Sub

  ''' <summary>Retrieves the collection of parameters from the current command to be set on a IDbCommand object.</summary>
  Public Function GetParameters() As DbParameterDescriptor()
    Return _Parameters
  End Function

  ''' <summary>Sets the specified properties on the IDbCommand object.</summary>
  ''' <param name="Command">The IDbCommand object to set the property values on.</param>
  Public Sub SetPropertiesOnCommand(ByVal Command As System.Data.Common.DbCommand)
    Command.CommandText = _CommandText
    Command.CommandTimeout = _CommandTimeout
    Command.CommandType = _CommandType
  End Sub
End Class
