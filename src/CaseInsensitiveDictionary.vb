Namespace Global.VelmeNex.StrataFrame

    ''' <summary>
    ''' A dictionary keyed by strings whose keys ignore case, so "Name" and "NAME" find the
    ''' same entry.
    ''' </summary>
    Public Class CaseInsensitiveDictionary(Of T)
        Inherits Dictionary(Of String, T)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

End Namespace
