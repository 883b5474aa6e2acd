' Reads an XML file without resolving external resources, and lets callers skip past text,
' comments and other nodes to the next element.
Imports System.Xml
Imports System.Xml.XPath

Friend Class DataSourcesReader
    Inherits XmlTextReader

    Public Sub New(ByVal fileName As String)
        MyBase.New(fileName)
        Me.XmlResolver = Nothing
    End Sub

    Public Function ReadToNextElement() As Boolean
        Do While Me.Read()
            If Me.NodeType = XmlNodeType.Element Then
                Return True
            End If
        Loop
        ' Reached only after Read finds no further nodes, so False means the end of the input.
        Return False
    End Function

End Class
