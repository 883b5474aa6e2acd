''' <summary>
''' These go out as one byte, so a member's position is its value (Begin = 0). Append new
''' members instead of reordering.
''' </summary>
Public Enum TransactionAction As Byte
    Begin
    Commit
    Rollback
End Enum

Public Enum TransactionActionResult As Byte
    OK
    [Error]
End Enum

Public Enum RemoteDataSourceCommand As Byte
    ExecuteNonQuery
    ExecuteScalar
    ExecuteDataTable
    ExecuteReader
    TransactionAction
    ExecuteDataSet
    ExecuteStreamingReader
End Enum

Public Enum SerializationType As Integer
    None
    CustomDataSerialization
    StreamingSerialization
    Utc
    LocalClientUtcServer
End Enum

''' <summary>
''' Tells the reader of a DbParameterDescriptor which form the parameter value takes on the
''' stream. Written as an Int32.
''' </summary>
Public Enum ParameterValueType As Integer
    DBNull
    [Nothing]
    Exception
    Normal
End Enum
