Imports System.Data
Imports System.Data.Common
Imports System.IO

''' <summary>
''' Encapsulates the results of an EnterpriseDatabase.ExecuteScalar method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteScalarResults
    Inherits BaseResults

    Private _ReturnValue As Object


    Public ReadOnly Property ReturnValue As Object
        Get
            Return _ReturnValue
        End Get
    End Property

    Protected Overrides Sub ReadDataFromStreamCore(reader As BinaryReader, dataSourceKey As String)
        ' A False flag means the server value was Nothing, and no length or bytes follow it.
        If reader.ReadBoolean Then
            Dim lValueLength As Integer = reader.ReadInt32()
            Dim lValueBytes As Byte() = reader.ReadBytes(lValueLength)
            Dim valueString As String = System.Text.Encoding.UTF8.GetString(lValueBytes)
            ' Deserializing to Object yields a JsonElement rather than the original type, so
            ' callers receive JSON-shaped data. JSON null stands for DBNull.Value.
            _ReturnValue = If(System.Text.Json.JsonSerializer.Deserialize(Of Object)(valueString), DBNull.Value)
        Else
            _ReturnValue = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Creates a new ExecuteScalarResults from the IO stream represented by the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read from the IO stream.</param>
    ''' <remarks></remarks>
    Public Shared Shadows Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteScalarResults
        Dim lResults As New ExecuteScalarResults
        lResults.ReadDataFromStream(Reader, dataSourceKey)
        Return lResults
    End Function

    ''' <summary>
    ''' Sets the scalar value to be returned to the caller.
    ''' </summary>
    ''' <param name="Value">The object to return.</param>
    ''' <remarks></remarks>
    Public Sub SetReturnValue(ByVal Value As Object)
        _ReturnValue = Value
    End Sub

    Protected Overrides Sub WriteDataToStreamCore(writer As BinaryWriter, dataSourceKey As String)
        ' Only Nothing takes the False flag. DBNull.Value is not Nothing, so it goes through
        ' the JSON branch as JSON null.
        If _ReturnValue Is Nothing Then
            writer.Write(False)
        Else
            writer.Write(True)
            Dim valueString As String = System.Text.Json.JsonSerializer.Serialize(If(_ReturnValue Is DBNull.Value, Nothing, _ReturnValue))
            Dim valueBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(valueString)
            ' The length counts UTF-8 bytes, not characters, and it must precede the bytes so
            ' the reader can size ReadBytes.
            writer.Write(valueBytes.Length)
            writer.Write(valueBytes)
        End If
    End Sub


End Class
