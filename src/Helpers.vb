Imports System.IO
Imports System.Data.Common

''' <summary>Provides methods for serializing and deserializing items.</summary>
Public NotInheritable Class Helpers

	'/// <summary>Creates a new instance of this class.</summary>
	Private Sub New()
		MyBase.New()
	End Sub

    ''' <summary>Serializes all of the information from the exception, including inner exceptions.</summary>
    ''' <param name="writer">The BinaryWriter to write the result to.</param>
    ''' <param name="ex">The exception to serialize.</param>
    Public Shared Sub SerializeException(ByVal writer As BinaryWriter, ByVal ex As Exception)

        ' Write out the FullName of the exception so the reconstituted instance is as close to the same type as the original as possible
        writer.Write(ex.GetType().FullName() & String.Empty)
        ' Fields go out in the fixed order DeserializeException reads them back: type name,
        ' message, stack trace, inner message. Appending String.Empty turns Nothing into an empty
        ' string, because BinaryWriter.Write rejects a null string.
        writer.Write(ex.Message & String.Empty)
        writer.Write(ex.StackTrace & String.Empty)
        ' Only the direct inner exception's message is kept; deeper levels and inner types are
        ' dropped.
        writer.Write(If(ex.InnerException?.Message, String.Empty))

    End Sub

    ''' <summary>Deserializes the exception from the reader's stream.</summary>
    ''' <param name="reader">The BinaryReader containing the serialized exception information.</param>
    ''' <returns>An instance of an Exception containing the information from the original exception, including inner exceptions.</returns>
    Public Shared Function DeserializeException(ByVal reader As BinaryReader) As Exception
		' NOTE: the order of serialization/deserialization must be the same

		' Create the exception based on the type that was written
		Dim typeName As String = reader.ReadString() ' Type is stored with its full name
		Dim message As String = reader.ReadString() ' ... the message should be the only thing that passes in the constructor
		' The stack trace is read only to keep the stream position correct; it is not placed on
		' the result.
		Dim stackTrace As String = reader.ReadString()
		Dim innerExceptionMessage As String = reader.ReadString()

		' Read the exception into a new instance as best we can
		Dim innerException As Exception = If(innerExceptionMessage.Length > 0, New Exception(innerExceptionMessage), Nothing)
		' The result is always a plain Exception; the original type survives only as text inside
		' the message.
		Return New Exception(String.Format("Server exception [{0}]: {1}", typeName, message), innerException)

	End Function

End Class
