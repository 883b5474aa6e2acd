''' <summary>
''' Encapsulates the params needed for a call to the EnterpriseDatabase.ExecuteDataTable method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteDataTableParams
    Inherits BaseParams

    Private Sub New()

    End Sub

    Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSourceKey As String)
        MyBase.New(Command, RemoteDataSourceKey)
    End Sub

    ''' <summary>
    ''' Reads all data from the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read the data.</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ReadDataFromStream(Reader As IO.BinaryReader, DataSourceKey As String)
        MyBase.ReadDataFromStream(Reader, DataSourceKey)
    End Sub
    Public Shared Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteDataTableParams
        Dim lParams As New ExecuteDataTableParams
        lParams.ReadDataFromStream(Reader, dataSourceKey)
        Return lParams
    End Function

    ''' <summary>
    ''' Serializes all data in the ExecuteDataTableParams to the IO stream represented by the binary writer.
    ''' </summary>
    ''' <param name="Writer">The binary writer used to serialize to the IO stream.</param>
    ''' <remarks>All data from the base classes are serialized.  Any data members of derived classes should override this method and serialize their data, ending with a call to the base class.</remarks>
    Public Overrides Sub WriteDataToStream(Writer As IO.BinaryWriter, DataSourceKey As String)
        MyBase.WriteDataToStream(Writer, DataSourceKey)
    End Sub

End Class
