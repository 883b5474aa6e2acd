''' <summary>
''' Checks that ServerDataSourceInfo.GetAllConfiguredDataSources reads a DataSources.config file
''' from the folder it is given and returns one entry per DataSource element, in document order. The
''' test writes a two-element XML file into a fresh temporary directory. It then checks that the
''' fully specified entry has every child element parsed into its typed property, and that the bare
''' entry has each missing element replaced by a default value.
''' </summary>
Public Class ServerDataSourceInfoTests

    <Fact>
    Public Sub GetAllConfiguredDataSources_ReadsEveryElement_AndDefaultsTheRest()
        Dim folder As String = Directory.CreateTempSubdirectory().FullName & Path.DirectorySeparatorChar
        Dim config = <DataSources>
                         <DataSource DataSourceKey="full">
                             <ConnectionString>Host=db;Database=app</ConnectionString>
                             <EncryptionKey>1,2,255</EncryptionKey>
                             <EncryptionVector>0,9</EncryptionVector>
                             <IsEncrypted>true</IsEncrypted>
                             <IsCompressed>True</IsCompressed>
                             <TransactionTimeout>90</TransactionTimeout>
                             <TypeFullName>Some.Item</TypeFullName>
                             <TypeAssemblyName>Some</TypeAssemblyName>
                             <TypeAssemblyVersion>2.0.0.0</TypeAssemblyVersion>
                             <TypeAssemblyCulture>en-US</TypeAssemblyCulture>
                             <TypeAssemblyPublicToken>0123456789abcdef</TypeAssemblyPublicToken>
                         </DataSource>
                         <DataSource DataSourceKey="bare"/>
                     </DataSources>
        config.Save(folder & "DataSources.config")

        Dim sources = ServerDataSourceInfo.GetAllConfiguredDataSources(folder)

        Assert.Equal(2, sources.Length)
        Dim full = sources(0)
        Assert.Equal("full", full.DataSourceKey)
        Assert.Equal("Host=db;Database=app", full.ConnectionString)
        ' The key and vector are written as comma-separated decimal numbers, one byte each, so
        ' "1,2,255" becomes three bytes and 255 reaches the top of the byte range.
        Assert.Equal(New Byte() {1, 2, 255}, full.EncryptionKey)
        Assert.Equal(New Byte() {0, 9}, full.EncryptionVector)
        Assert.True(full.IsEncrypted)
        ' The two flags are written as "true" and "True", and both must read as True, so the
        ' boolean parse has to ignore case.
        Assert.True(full.IsCompressed)
        Assert.Equal(90, full.TransactionTimeout)
        Assert.Equal("Some.Item", full.TypeFullName)
        Assert.Equal("Some", full.TypeAssemblyName)
        Assert.Equal("2.0.0.0", full.TypeAssemblyVersion)
        Assert.Equal("en-US", full.TypeAssemblyCulture)
        Assert.Equal("0123456789abcdef", full.TypeAssemblyPublicToken)

        Dim bare = sources(1)
        Assert.Equal("bare", bare.DataSourceKey)
        ' With no ConnectionString element, the entry gets this default connection string rather
        ' than Nothing or an empty string.
        Assert.Equal("Server=localhost;Integrated Security=SSPI;Database=MyDatabase;", bare.ConnectionString)
        ' Missing key and vector elements must yield empty byte arrays, not Nothing.
        Assert.Empty(bare.EncryptionKey)
        Assert.Empty(bare.EncryptionVector)
        Assert.False(bare.IsEncrypted)
        Assert.False(bare.IsCompressed)
        ' A missing timeout defaults to 3600, and a missing type defaults to the SQL data source
        ' item with a neutral culture.
        Assert.Equal(3600, bare.TransactionTimeout)
        Assert.Equal("VelmeNex.StrataFrame.Data.SqlDataSourceItem", bare.TypeFullName)
        Assert.Equal("neutral", bare.TypeAssemblyCulture)
    End Sub

End Class
