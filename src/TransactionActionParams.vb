' Carries a Begin, Commit or Rollback request for a remote data source, together with an isolation
' level, in the binary parameter format of BaseParams. The transaction key is held in the base
' command descriptor, so TransactionKey reads it back through Command. WriteDataToStream and
' ReadDataFromStream put the action and level after the base data, in the same order.
Imports System.Data
Imports System.IO

Public Class TransactionActionParams
    Inherits BaseParams

    Private _Action As TransactionAction
    Private _Level As IsolationLevel

    ''' <summary>
    ''' Used by CreateFromStream, which fills the empty instance from the stream.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(RemoteDataSourceKey As String, TransactionKey As String, Action As TransactionAction, Level As IsolationLevel)
        ' The empty SqlCommand carries no SQL; the descriptor is there to hold TransactionKey for
        ' the base class and its stream format.
        MyBase.New(New DbCommandDescriptor(New Microsoft.Data.SqlClient.SqlCommand(String.Empty), True, TransactionKey, Nothing), RemoteDataSourceKey)

        _Action = Action
        _Level = Level

    End Sub

    Public ReadOnly Property Action As TransactionAction
        Get
            Return _Action
        End Get
    End Property

    Public ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return _Level
        End Get
    End Property

    Public ReadOnly Property TransactionKey As String
        Get
            Return Command.TransactionKey
        End Get
    End Property

#Region " Protected Methods "

    Protected Overrides Sub ReadDataFromStream(Reader As BinaryReader, dataSourceKey As String)
        MyBase.ReadDataFromStream(Reader, dataSourceKey)

        ' Action is read as one byte and Level as an Int32, after the base fields, in exactly the
        ' order WriteDataToStream writes them.
        _Action = CType(Reader.ReadByte, TransactionAction)
        _Level = CType(Reader.ReadInt32, IsolationLevel)
    End Sub

#End Region

#Region " Shared Methods "

    Public Shared Function CreateFromStream(Reader As BinaryReader, dataSourceKey As String) As TransactionActionParams
        Dim p As New TransactionActionParams

        p.ReadDataFromStream(Reader, dataSourceKey)

        Return p
    End Function

#End Region

#Region " Public Methods "

    Public Overrides Sub WriteDataToStream(writer As BinaryWriter, dataSourceKey As String)
        MyBase.WriteDataToStream(writer, dataSourceKey)

        writer.Write(CByte(_Action))
        writer.Write(CInt(_Level))
    End Sub

#End Region

End Class
