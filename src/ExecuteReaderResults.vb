Imports System.Data
Imports System.Data.Common
Imports System.IO

''' <summary>
''' Encapsulates the results of an EnterpriseDatabase.ExecuteReader method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteReaderResults
    Inherits BaseResults

    Private _ReturnReader As EnterpriseDataReader = Nothing


    Public ReadOnly Property ReturnReader As EnterpriseDataReader
        Get
            Return _ReturnReader
        End Get
    End Property

    Protected Overrides Sub ReadDataFromStreamCore(reader As BinaryReader, dataSourceKey As String)
        ' This always uses the reader's own binary format, whatever serialization mode the
        ' data source key selects.
        _ReturnReader = EnterpriseDataReader.ReadDataFromStream(reader)
    End Sub

    ''' <summary>
    ''' Creates a new ExecuteReaderResults from the IO stream represented by the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read from the IO stream.</param>
    ''' <remarks></remarks>
    Public Shared Shadows Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteReaderResults
        Dim lResults As New ExecuteReaderResults
        lResults.ReadDataFromStream(Reader, dataSourceKey)
        Return lResults
    End Function

    ''' <summary>
    ''' Sets the reader to be returned to the caller.
    ''' </summary>
    ''' <param name="Reader">The reader to return.</param>
    ''' <remarks></remarks>
    Public Sub SetReturnReader(ByVal Reader As IDataReader)

        ' Copies every row of the source into memory. The source is read to its end but not
        ' closed here.
        Dim lEDR As New EnterpriseDataReader
        lEDR.SetDataFromReader(Reader)
        _ReturnReader = lEDR

    End Sub

    Protected Overrides Sub WriteDataToStreamCore(writer As BinaryWriter, dataSourceKey As String)
        ' Requires SetReturnReader to have been called first; otherwise _ReturnReader is
        ' Nothing.
        _ReturnReader.WriteDataToStream(writer)
    End Sub

End Class
