''' <summary>
''' Exception raised when an error occurs while executing a command on the remote data source.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class EnterpriseDataSourceException
    Inherits Exception

    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseDataSourceException" /> class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Leaves the message to the base Exception default, so Message carries no
        ' remote-data-source wording.
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseDataSourceException" /> class.
    ''' </summary>
    ''' <param name="Message">The message that describes the error.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseDataSourceException" /> class.
    ''' </summary>
    ''' <param name="InnerException">Exception that is the cause of the current exception.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal InnerException As Exception)
        ' This is the only constructor that fills in its own text. The fixed message defers
        ' the detail to the inner exception, so handlers must read InnerException to find the
        ' real cause.
        MyBase.New("An error occurred while executing the command on the remote data source.  See the inner exception for more details.", InnerException)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseDataSourceException" /> class.
    ''' </summary>
    ''' <param name="Message">The message that describes the error.</param>
    ''' <param name="InnerException">Exception that is the cause of the current exception.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseDataSourceException" /> class.
    ''' </summary>
    ''' <param name="info">The serialization information object that contains the values for the given class.</param>
    ''' <param name="context">The description of the context for the given serialization stream.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Rebuilds the exception from serialized state. The class adds no fields, so the base
        ' constructor restores everything. Keep it alongside the Serializable attribute so the
        ' type can still be deserialized.
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Base class for any type of communication from the server to the client which is not an exception.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class EnterpriseServerMessageException
    Inherits EnterpriseDataSourceException

    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseServerMessageException" /> class.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' This type derives from EnterpriseDataSourceException, so a handler for that base
        ' type also catches server messages. Catch this type first when the two need different
        ' handling.
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseServerMessageException" /> class.
    ''' </summary>
    ''' <param name="Message">The message that describes the error.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseServerMessageException" /> class.
    ''' </summary>
    ''' <param name="InnerException">Exception that is the cause of the current exception.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal InnerException As Exception)
        ' The text is the same as the base class's inner-exception constructor, so the message
        ' alone does not tell a server message from a command error.
        MyBase.New("An error occurred while executing the command on the remote data source.  See the inner exception for more details.", InnerException)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseServerMessageException" /> class.
    ''' </summary>
    ''' <param name="Message">The message that describes the error.</param>
    ''' <param name="InnerException">Exception that is the cause of the current exception.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="EnterpriseServerMessageException" /> class.
    ''' </summary>
    ''' <param name="info">The serialization information object that contains the values for the given class.</param>
    ''' <param name="context">The description of the context for the given serialization stream.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' This class adds no fields either, so the base constructor restores all state.
        MyBase.New(info, context)
    End Sub
End Class
