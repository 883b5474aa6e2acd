Imports System.Data.Common
Imports System.IO

''' <summary>
''' Encapsulates the results of an EnterpriseDatabase.ExecuteNonQuery method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteNonQueryResults
    Inherits BaseResults

    Private _RecordsAffected As Integer


    Public ReadOnly Property RecordsAffected As Integer
        Get
            Return _RecordsAffected
        End Get
    End Property

    ''' <summary>
    ''' The payload is a single Int32, the same for every serialization mode, so the data source
    ''' key is not consulted.
    ''' </summary>
    Protected Overrides Sub ReadDataFromStreamCore(reader As BinaryReader, dataSourceKey As String)

        ' Read the records affected
        _RecordsAffected = reader.ReadInt32

    End Sub

    ''' <summary>
    ''' Creates a new ExecuteNonQueryResults from the IO stream represented by the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read from the IO stream.</param>
    ''' <remarks></remarks>
    Public Shared Shadows Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteNonQueryResults
        Dim lResults As New ExecuteNonQueryResults
        lResults.ReadDataFromStream(Reader, dataSourceKey)
        Return lResults
    End Function

    ''' <summary>
    ''' Sets the number of records affected by the command to be returned to the caller.
    ''' </summary>
    ''' <param name="Number">The number of records affected.</param>
    ''' <remarks></remarks>
    Public Sub SetRecordsAffected(ByVal Number As Integer)
        ' ADO.NET's ExecuteNonQuery reports -1 for statements that affect no rows, and that
        ' value is passed through unchanged.
        _RecordsAffected = Number
    End Sub

    ''' <summary>
    ''' Writes exactly one Int32, mirroring ReadDataFromStreamCore.
    ''' </summary>
    Protected Overrides Sub WriteDataToStreamCore(writer As BinaryWriter, dataSourceKey As String)

        ' Write the records affected
        writer.Write(_RecordsAffected)

    End Sub


End Class
