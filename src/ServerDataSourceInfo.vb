Imports System.Xml

''' <summary>
''' Holds one data source's settings as read from DataSources.config. Every field starts at a
''' default and is overwritten only when the matching element is present, so a partial entry still
''' yields a complete object.
''' </summary>
Public Class ServerDataSourceInfo
    ' This class is used to asist the server in
    ' populating datasource objects.

#Region "Private Member Variables"
    Private _ConnectionString As String = "Server=localhost;Integrated Security=SSPI;Database=MyDatabase;"
    Private _DataSourceKey As String = String.Empty
    Private _EncryptionKey(-1) As Byte
    Private _EncryptionVector(-1) As Byte
    Private _IsCompressed As Boolean = False
    Private _IsEncrypted As Boolean = False
    Private _TransactionTimeout As Integer = 3600
    Private _TypeAssemblyCulture As String = "neutral"
    Private _TypeAssemblyName As String = "VelmeNex StrataFrame Base"
    Private _TypeAssemblyPublicToken As String = "99fe9917f71608a7"
    Private _TypeAssemblyVersion As String = "1.6.0.0"
    Private _TypeFullName As String = "VelmeNex.StrataFrame.Data.SqlDataSourceItem"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Private so that instances come only from GetAllConfiguredDataSources.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region "Public Properties"

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
    End Property

    Public ReadOnly Property EncryptionKey() As Byte()
        Get
            Return _EncryptionKey
        End Get
    End Property

    Public ReadOnly Property EncryptionVector() As Byte()
        Get
            Return _EncryptionVector
        End Get
    End Property

    Public ReadOnly Property IsCompressed() As Boolean
        Get
            Return _IsCompressed
        End Get
    End Property

    Public ReadOnly Property IsEncrypted() As Boolean
        Get
            Return _IsEncrypted
        End Get
    End Property

    Public ReadOnly Property TransactionTimeout() As Integer
        Get
            Return _TransactionTimeout
        End Get
    End Property

    Public ReadOnly Property TypeAssemblyCulture() As String
        Get
            Return _TypeAssemblyCulture
        End Get
    End Property

    Public ReadOnly Property TypeAssemblyName() As String
        Get
            Return _TypeAssemblyName
        End Get
    End Property

    Public ReadOnly Property TypeAssemblyPublicToken() As String
        Get
            Return _TypeAssemblyPublicToken
        End Get
    End Property

    Public ReadOnly Property TypeAssemblyVersion() As String
        Get
            Return _TypeAssemblyVersion
        End Get
    End Property

    Public ReadOnly Property TypeFullName() As String
        Get
            Return _TypeFullName
        End Get
    End Property

    Public ReadOnly Property DataSourceKey() As String
        Get
            Return _DataSourceKey
        End Get
    End Property
#End Region

#Region "Private Shared Member Functions"

    ''' <summary>
    ''' Turns a comma-separated list of decimal byte values into an array, so "12,0,255" becomes
    ''' {12, 0, 255}. Byte.Parse throws on any entry outside 0-255 or on an empty entry such as one
    ''' left by a trailing comma, which fails the whole load.
    ''' </summary>
    Private Shared Function GetBytesFromString(ByVal byteString As String) As Byte()

        'This creates a list<byte> which will auto expand
        'with a starting size of roughly half of what we think
        'that we will need for this size.
        Dim returnBytes As New Generic.List(Of Byte)(24)

        'this takes the string that we are given and converts
        'it back into it's original byte array format using
        'the known comma delimitor that was used.
        Dim byteStrings() As String = byteString.Split(","c)

        ' we can now parse these, byte by byte.
        ' they are guaranteed to be in 0-255 ranges,
        ' so we shouldn't need to be clever, beyond the
        ' list<byte> expansion..
        Dim bString As String
        For Each bString In byteStrings

            ' add to the return bytes.
            returnBytes.Add(Byte.Parse(bString))
        Next bString

        ' finally, return the bytes.
        Return returnBytes.ToArray
    End Function

#End Region

#Region "Public Shared Member Functions"

    ''' <summary>
    ''' Returns one object per DataSource element in document order, with no check for duplicate
    ''' keys. appPath is joined to the file name as it is, so it must end with a directory
    ''' separator.
    ''' </summary>
    Public Shared Function GetAllConfiguredDataSources(ByVal appPath As String) As ServerDataSourceInfo()
        Dim xmlDoc As New XmlDocument
        Dim retArray As New Generic.List(Of ServerDataSourceInfo)
        ' load the config file.
        xmlDoc.Load(appPath & "DataSources.config")

        ' create an array of all the elements named DataSource
        ' this gives us all the datasources.
        ' create a datasourceinfo for each one of them.
        ' then load it up with the data.
        Dim nodes As XmlNodeList = xmlDoc.GetElementsByTagName("DataSource")
        Dim dataSource As ServerDataSourceInfo

        Dim node As XmlNode
        Dim propNode As XmlNode

        ' GetElementsByTagName matches DataSource elements at any depth, not only those directly
        ' under the root.
        For Each node In nodes
            ' new one up,
            dataSource = New ServerDataSourceInfo
            ' check out the datasourceKey.
            If node.Attributes("DataSourceKey") IsNot Nothing Then
                dataSource._DataSourceKey = node.Attributes("DataSourceKey").Value
            End If
            ' start loading properties.
            ' all we have to do is check the propnode name, and deserialize.
            For Each propNode In node.ChildNodes
                ' Element names are matched case-sensitively. Unknown names are ignored, and a
                ' repeated name keeps the last value. Each recognized element must have a child
                ' node, since its FirstChild value is read directly.
                Select Case propNode.Name
                    Case "ConnectionString"
                        dataSource._ConnectionString = propNode.FirstChild.Value
                    Case "TypeFullName"
                        dataSource._TypeFullName = propNode.FirstChild.Value
                    Case "TypeAssemblyName"
                        dataSource._TypeAssemblyName = propNode.FirstChild.Value
                    Case "TypeAssemblyVersion"
                        dataSource._TypeAssemblyVersion = propNode.FirstChild.Value
                    Case "TypeAssemblyCulture"
                        dataSource._TypeAssemblyCulture = propNode.FirstChild.Value
                    Case "TypeAssemblyPublicToken"
                        dataSource._TypeAssemblyPublicToken = propNode.FirstChild.Value
                    Case "IsEncrypted"
                        ' Boolean.Parse accepts only "True" or "False" in any letter case, not 1
                        ' or 0.
                        dataSource._IsEncrypted = Boolean.Parse(propNode.FirstChild.Value)
                    Case "IsCompressed"
                        dataSource._IsCompressed = Boolean.Parse(propNode.FirstChild.Value)
                    Case "EncryptionKey"
                        dataSource._EncryptionKey = GetBytesFromString(propNode.FirstChild.Value)
                    Case "EncryptionVector"
                        dataSource._EncryptionVector = GetBytesFromString(propNode.FirstChild.Value)
                    Case "TransactionTimeout"
                        ' Parsed with the current culture. A malformed number aborts loading of
                        ' every data source, not just this one.
                        dataSource._TransactionTimeout = Integer.Parse(propNode.FirstChild.Value)

                End Select
            Next

            ' add it to the list.
            retArray.Add(dataSource)
        Next
        ' return the list.
        Return retArray.ToArray()

    End Function
#End Region

End Class
