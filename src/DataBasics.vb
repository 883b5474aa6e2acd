Namespace Global.VelmeNex.StrataFrame.Data

    ''' <summary>
    ''' Holds the data sources that requests run against, keyed by data source key. The host
    ''' fills the collection when it starts.
    ''' </summary>
    Public NotInheritable Class DataBasics

        '/// <summary>Creates a new instance of this class.</summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Private Shared _DataSources As New Dictionary(Of String, DbDataSourceItem)

        Public Shared ReadOnly Property DataSources() As Dictionary(Of String, DbDataSourceItem)
            Get
                Return _DataSources
            End Get
        End Property

    End Class

End Namespace
