Imports System.IO
''' <summary>
''' Carries one TransactionActionResult through the BaseResults stream format as a single byte.
''' </summary>
Public Class TransactionActionResults
    Inherits BaseResults
    ''' <summary>
    ''' Only SetReturnResult and ReadDataFromStreamCore assign this field.
    ''' </summary>
    Private _Result As TransactionActionResult

    ''' <summary>
    ''' A new instance reports OK, the zero value, until SetReturnResult is called.
    ''' </summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property Result As TransactionActionResult
        Get
            Return _Result
        End Get
    End Property

#Region " Protected Methods "

    Protected Overrides Sub ReadDataFromStreamCore(reader As System.IO.BinaryReader, dataSourceKey As String)
        ' One byte, matching WriteDataToStreamCore; unknown values are not rejected.
        _Result = CType(reader.ReadByte(), TransactionActionResult)
    End Sub

#End Region


#Region " Shared Methods "

    Public Shared Function CreateFromStream(Reader As BinaryReader, dataSourceKey As String) As TransactionActionResults
        Dim r As New TransactionActionResults

        ' A fresh instance is created first, so the inherited ReadDataFromStream has the reader
        ' and key to fill it from.
        r.ReadDataFromStream(Reader, dataSourceKey)

        Return r
    End Function

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Callers set the value here before the instance is written out.
    ''' </summary>
    Public Sub SetReturnResult(Value As TransactionActionResult)
        _Result = Value

    End Sub

    ''' <summary>
    ''' Writes the counterpart of ReadDataFromStreamCore, so both sides must agree on the enum's
    ''' values.
    ''' </summary>
    Protected Overrides Sub WriteDataToStreamCore(writer As BinaryWriter, dataSourceKey As String)
        writer.Write(CByte(_Result))
    End Sub

#End Region

End Class
