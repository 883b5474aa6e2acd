Imports System.Data
Imports System.IO
Imports Npgsql
Imports VelmeNex.StrataFrame.Data
Imports VelmeNex.StrataFrame.Data.Enterprise

''' <summary>
''' Plays the web host's part: registers the data sources of DataSources.config, then runs the
''' query of its first argument as a client's ExecuteDataTable request and prints the table.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        ' Npgsql takes DateTime parameters as SQL Server's provider does, before the first connection
        AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", True)

        ' The host: one DbDataSourceItem and one transaction timeout per configured data source
        Dim sources() As ServerDataSourceInfo = ServerDataSourceInfo.GetAllConfiguredDataSources(AppContext.BaseDirectory)
        For Each info As ServerDataSourceInfo In sources
            DataBasics.DataSources(info.DataSourceKey) = New DbDataSourceItem(info.DataSourceKey, info.ConnectionString, NpgsqlFactory.Instance)
            RequestProcessor.TransactionTimeouts(info.DataSourceKey) = info.TransactionTimeout
        Next
        Dim key As String = sources(0).DataSourceKey

        ' The client writes its request
        Dim request As New ExecuteDataTableParams(New DbCommandDescriptor(New NpgsqlCommand(args(0)), False, String.Empty, Nothing), key)
        Dim requestStream As New MemoryStream()
        request.WriteDataToStream(New BinaryWriter(requestStream), key)

        ' The server reads it, runs it and writes the results
        Dim received As ExecuteDataTableParams = ExecuteDataTableParams.CreateFromStream(New BinaryReader(New MemoryStream(requestStream.ToArray())), key)
        Dim responseStream As New MemoryStream()
        RequestProcessor.ExecuteDataTable(received, key).WriteDataToStream(New BinaryWriter(responseStream), key)

        ' The client reads the results
        Dim results As ExecuteDataTableResults = ExecuteDataTableResults.CreateFromStream(New BinaryReader(New MemoryStream(responseStream.ToArray())), key)
        If results.ExceptionThrown Then
            Console.WriteLine(results.ExceptionObject.Message)
            Return
        End If

        Console.WriteLine(String.Join(vbTab, results.ReturnTable.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)))
        For Each row As DataRow In results.ReturnTable.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub

End Module
