''' <summary>
''' Encapsulates the params needed for a call to the EnterpriseDatabase.ExecuteScalar method.
''' </summary>
''' <remarks></remarks>
Public Class ExecuteScalarParams
    Inherits BaseParams

    ''' <summary>
    ''' Used only by CreateFromStream, which needs an empty instance before filling it from the
    ''' stream.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' The command descriptor and data source key are held by BaseParams. This class adds no
    ''' state of its own.
    ''' </summary>
    Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSourceKey As String)
        MyBase.New(Command, RemoteDataSourceKey)
    End Sub

    ''' <summary>
    ''' Reads all data from the binary reader.
    ''' </summary>
    ''' <param name="Reader">The binary reader used to read the data.</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ReadDataFromStream(Reader As IO.BinaryReader, DataSourceKey As String)
        ' No extra fields, so only the base data is read. This must stay symmetric with
        ' WriteDataToStream.
        MyBase.ReadDataFromStream(Reader, DataSourceKey)
    End Sub
    ''' <summary>
    ''' Builds an instance and fills it from the stream in the same order WriteDataToStream
    ''' produced it.
    ''' </summary>
    Public Shared Function CreateFromStream(ByVal Reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As ExecuteScalarParams
        Dim lParams As New ExecuteScalarParams
        lParams.ReadDataFromStream(Reader, dataSourceKey)
        Return lParams
    End Function

    ''' <summary>
    ''' Serializes all data in the ExecuteScalarParams to the IO stream represented by the binary writer.
    ''' </summary>
    ''' <param name="Writer">The binary writer used to serialize to the IO stream.</param>
    ''' <remarks>All data from the base classes are serialized.  Any data members of derived classes should override this method and serialize their data, ending with a call to the base class.</remarks>
    Public Overrides Sub WriteDataToStream(Writer As IO.BinaryWriter, DataSourceKey As String)
        ' Writes only the base data, matching ReadDataFromStream.
        MyBase.WriteDataToStream(Writer, DataSourceKey)
    End Sub

End Class
