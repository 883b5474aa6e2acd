Imports System.Data.Common
Imports System.IO

''' <summary>
''' Base for request parameter objects. The stream form is the command descriptor followed by
''' the remote data source key, in that order.
''' </summary>
Public MustInherit Class BaseParams
    ''' <summary>
    ''' Class constructor
    ''' </summary>
    Public Sub New(ByVal Command As DbCommandDescriptor, ByVal RemoteDataSourceKey As String)
        'Initialize the object
        _Command = Command
        _RemoteDataSourceKey = RemoteDataSourceKey
    End Sub

    'NOTICE: Required for serialization
    ''' <summary>
    ''' Class constructor SHOULD NOT BE USED!  This constructor NEEDS to be overridden in subclasses to ensure proper object deserialization.
    ''' </summary>
    Protected Sub New()
    End Sub

    Private _Command As DbCommandDescriptor
    Private _RemoteDataSourceKey As String

    Public ReadOnly Property Command() As DbCommandDescriptor
        Get
            Return _Command
        End Get
    End Property
    ''' <summary>
    ''' Returns the Remote Data Source Key for the object
    ''' </summary>
    Public ReadOnly Property RemoteDataSource() As String
        Get
            Return _RemoteDataSourceKey
        End Get
    End Property

    ''' <summary>
    ''' Must read fields in the same order that WriteDataToStream writes them. The stored key
    ''' comes from the stream, not from the dataSourceKey argument.
    ''' </summary>
    Protected Overridable Sub ReadDataFromStream(ByVal Reader As BinaryReader, ByVal dataSourceKey As String)
        _Command = DbCommandDescriptor.ReadDataFromStream(Reader, dataSourceKey)
        _RemoteDataSourceKey = Reader.ReadString
    End Sub

    ''' <summary>
    ''' Command and key must both be set. A Nothing command fails on the call, and BinaryWriter
    ''' rejects a Nothing string.
    ''' </summary>
    Public Overridable Sub WriteDataToStream(ByVal Writer As BinaryWriter, ByVal dataSourceKey As String)
        _Command.WriteDataToStream(Writer, dataSourceKey)
        Writer.Write(_RemoteDataSourceKey)
    End Sub

End Class

''' <summary>
''' Base class for object that returns the results of a task
''' </summary>
Public MustInherit Class BaseResults

    ''' <summary>
    ''' ExceptionThrown is the first field on the wire. When it is set, nothing else follows.
    ''' </summary>
    Private _ExceptionObject As Exception
    Private _ExceptionThrown As Boolean = False

    ''' <summary>
    ''' Reads the object contents from the stream
    ''' </summary>
    Protected MustOverride Sub ReadDataFromStreamCore(ByVal reader As BinaryReader, ByVal dataSourceKey As String)

    ''' <summary>
    ''' Writes the object contents to the stream
    ''' </summary>
    Protected MustOverride Sub WriteDataToStreamCore(ByVal writer As BinaryWriter, ByVal dataSourceKey As String)

    ''' <summary>
    ''' Returns the Exception object if set
    ''' </summary>
    Public ReadOnly Property ExceptionObject() As Exception
        Get
            Return _ExceptionObject
        End Get
    End Property
    ''' <summary>
    ''' Returns true if the task threw an exception
    ''' </summary>
    Public ReadOnly Property ExceptionThrown() As Boolean
        Get
            Return _ExceptionThrown
        End Get
    End Property

    ' OUTPUT PARAMETERS
    Private _OutputParameters As DbParameterDescriptor()
    ' OUTPUT PARAMETERS

    ''' <summary>
    ''' Reads the object contents from the stream
    ''' </summary>
    Protected Function ReadDataFromStream(ByVal reader As BinaryReader, ByVal dataSourceKey As String) As Boolean
        Dim outputParams As New List(Of DbParameterDescriptor)

        ' On the exception path only the serialized exception is read, False is returned, and
        ' the output parameters keep their previous value.
        _ExceptionThrown = reader.ReadBoolean
        If _ExceptionThrown Then
            _ExceptionObject = Helpers.DeserializeException(reader)
            Return False
        End If

        ' The field order depends on the serialization type for this key. Streaming puts core
        ' data before the output parameters, and the other mode reverses them. Both ends must
        ' resolve the same type, or the fields are read out of step.
        Dim serializationType As SerializationType = RequestProcessor.GetSerializationType(dataSourceKey)
        If serializationType = SerializationType.StreamingSerialization Then
            ReadDataFromStreamCore(reader, dataSourceKey)

            ' This is checked only on the streaming path, by the writer as well. The non-streaming
            ' path always reads the parameter list.
            If Me.SupportsOutputParameters() Then
                ' The loop bound is inclusive, so a count of 3 runs 0 to 2. A count of 0 gives
                ' -1, so nothing is read and the result is an empty array, not Nothing.
                Dim lastOutputParameterIndex As Integer = reader.ReadInt32() - 1
                For pmtIndex As Integer = 0 To lastOutputParameterIndex
                    outputParams.Add(DbParameterDescriptor.ReadDataFromStream(reader, dataSourceKey))
                Next
                _OutputParameters = outputParams.ToArray()
            End If

            Return True
        Else
            Dim lastOutputParameterIndex As Integer = reader.ReadInt32() - 1
            For pmtIndex As Integer = 0 To lastOutputParameterIndex
                outputParams.Add(DbParameterDescriptor.ReadDataFromStream(reader, dataSourceKey))
            Next
            _OutputParameters = outputParams.ToArray

            ReadDataFromStreamCore(reader, dataSourceKey)

            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns true if this result params supports output parameters
    ''' </summary>
    Public Overridable ReadOnly Property SupportsOutputParameters() As Boolean
        Get
            ' Defaults to True. Only the streaming path consults it.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the output parameters that were set or Nothing if none
    ''' </summary>
    Public Function GetOutputParameters() As DbParameterDescriptor()
        ' Stays Nothing until parameters are set or read. After a read with zero parameters it
        ' is an empty array.
        Return _OutputParameters
    End Function

    ''' <summary>
    ''' Sets an exception
    ''' </summary>
    Public Sub SetException(ByVal ExceptionObject As Exception)
        'Set the values on this object
        _ExceptionObject = ExceptionObject
        _ExceptionThrown = True
    End Sub

    ''' <summary>
    ''' Fills the output parameters collection
    ''' </summary>
    Public Sub SetOutputParameters(ByVal ExecutedCommand As DbCommand)
        Dim outputParams As New List(Of DbParameterDescriptor)

        ' Only Output, ReturnValue and InputOutput parameters are copied, and plain Input
        ' parameters are skipped. Call this after execution so the values are filled in.
        For Each parameter As DbParameter In ExecutedCommand.Parameters
            If parameter.Direction = ParameterDirection.Output OrElse parameter.Direction = ParameterDirection.ReturnValue OrElse parameter.Direction = ParameterDirection.InputOutput Then
                outputParams.Add(New DbParameterDescriptor(parameter, Nothing))
            End If
        Next

        _OutputParameters = outputParams.ToArray()
    End Sub
    ''' <summary>
    ''' Writes the object contents to the stream
    ''' </summary>
    Public Function WriteDataToStream(ByVal writer As BinaryWriter, ByVal dataSourceKey As String) As Boolean
        ' When an exception is set, only it is written, False is returned, and neither the
        ' core data nor the parameters are written.
        writer.Write(_ExceptionThrown)

        If _ExceptionThrown Then
            Helpers.SerializeException(writer, _ExceptionObject)
            Return False
        End If

        ' Must use the same key as the reader so both sides pick the same field order.
        Dim serializationType As SerializationType = RequestProcessor.GetSerializationType(dataSourceKey)

        If serializationType = SerializationType.StreamingSerialization Then
            WriteDataToStreamCore(writer, dataSourceKey)

            If Not _ExceptionThrown Then
                If Not Me.SupportsOutputParameters() Then
                    ' The reader skips them too, so nothing is written.
                ElseIf _OutputParameters IsNot Nothing Then
                    writer.Write(_OutputParameters.Length)
                    For Each prmDesc As DbParameterDescriptor In _OutputParameters
                        prmDesc.WriteDataToStream(writer, dataSourceKey)
                    Next
                Else
                    ' A Nothing parameter array goes out as count 0, so the receiver gets an
                    ' empty array rather than Nothing.
                    writer.Write(0)
                End If
            Else
                Return False
            End If
        Else
            If _OutputParameters IsNot Nothing Then
                writer.Write(_OutputParameters.Length)
                For Each prmDesc As DbParameterDescriptor In _OutputParameters
                    prmDesc.WriteDataToStream(writer, dataSourceKey)
                Next
            Else
                writer.Write(0)
            End If
            WriteDataToStreamCore(writer, dataSourceKey)
        End If
        Return True
    End Function

End Class
