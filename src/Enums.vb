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
End Enum
