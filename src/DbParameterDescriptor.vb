Imports Microsoft.Data.SqlClient

''' <summary>Describes an IDataParameter in a serializable format to deliver to the server.</summary>
''' <remarks>Certain properties (ie. Precision and Scale) are not serialized on the object
''' because they have no relevance on the server (since they are already applied there or don't matter).</remarks>
Public Class DbParameterDescriptor
  ''' <summary>The DbType value of the parameter.</summary>
  Private _DbType As System.Data.DbType

  ''' <summary>The Direction of the parameter.</summary>
  Private _Direction As System.Data.ParameterDirection

  ''' <summary>The NativeDbType value of the parameter.</summary>
  Private _NativeDbType As Integer

  ''' <summary>The ParameterName of the parameter.</summary>
  Private _ParameterName As String

  ''' <summary>The Size of the parameter.</summary>
  Private _Size As Integer

  ''' <summary>The SourceColumn of the parameter.</summary>
  Private _SourceColumn As String

  ''' <summary>The SourceVersion value of the parameter.</summary>
  Private _SourceVersion As System.Data.DataRowVersion

  ''' <summary>The UdtType value of the parameter.</summary>
  Private _UdtType As String

  ''' <summary>The Value value of the parameter.</summary>
  Private _Value As Object

  ''' <summary>Creates a new instance of the DbParameterDescriptor class.</summary>
  Private Sub New()
    ' default constructor, no implementation required
  End Sub

  ''' <summary>Creates a new instance of the DbParameterDescriptor class.</summary>
  ''' <param name="Parameter">The existing IDataParameter object to get the values from.</param>
  ''' <param name="DataSource">The DbDataSourceItem object representing the database to which the command will execute against.</param>
  Public Sub New(ByVal Parameter As System.Data.Common.DbParameter, ByVal DataSource As DbDataSourceItem)
    ' get the proper NativeDbType (if possible)
    _DbType = Parameter.DbType
    _Direction = Parameter.Direction

    If DataSource IsNot Nothing Then
      _NativeDbType = DataSource.GetNativeDbType(Parameter)
    Else
      _NativeDbType = -1
    End If

    _ParameterName = Parameter.ParameterName
    _Size = Parameter.Size
    _SourceColumn = Parameter.SourceColumn
    _SourceVersion = Parameter.SourceVersion
    _Value = Parameter.Value

    ' set UdtType if necessary
    Dim sqlParam As SqlParameter = TryCast(Parameter, SqlParameter)

    If sqlParam IsNot Nothing Then
      _UdtType = sqlParam.UdtTypeName
    Else
      _UdtType = String.Empty
    End If
  End Sub

  ''' <summary>Gets or sets the DbType of the parameter.</summary>
  Public Property DbType() As System.Data.DbType
    Get
      Return _DbType
    End Get
    Set(ByVal value As System.Data.DbType)
      _DbType = value
    End Set
  End Property

  ''' <summary>Gets or sets the Direction of the parameter.</summary>
  Public Property Direction() As System.Data.ParameterDirection
    Get
      Return _Direction
    End Get
    Set(ByVal value As System.Data.ParameterDirection)
      _Direction = value
    End Set
  End Property

  ''' <summary>Gets the native database type associated with the parameter.</summary>
  Public ReadOnly Property NativeDbType() As Integer
    Get
      Return _NativeDbType
    End Get
  End Property

  ''' <summary>Gets the ParameterName of the parameter.</summary>
  Public ReadOnly Property ParameterName() As String
    Get
      Return _ParameterName
    End Get
  End Property

  ''' <summary>Gets the Size of the parameter.</summary>
  Public ReadOnly Property Size() As Integer
    Get
      Return _Size
    End Get
  End Property

  ''' <summary>Gets the SourceColumn of the parameter.</summary>
  Public ReadOnly Property SourceColumn() As String
    Get
      Return _SourceColumn
    End Get
  End Property

  ''' <summary>Gets the SourceVersion of the parameter.</summary>
  Public ReadOnly Property SourceVersion() As System.Data.DataRowVersion
    Get
      Return _SourceVersion
    End Get
  End Property

  ''' <summary>Gets the Value of the parameter.</summary>
  Public ReadOnly Property Value() As Object
    Get
      Return _Value
    End Get
  End Property

  ''' <summary>Sets the specified properties on the IDataParameter object.</summary>
  ''' <param name="Parameter">The System.Data.Common.DbParameter object to set the property values on.</param>
  ''' <param name="DataSource">The DbDataSourceItem object representing the database to which the command will execute against.</param>
  Public Sub SetPropertiesOnParameter(ByVal Parameter As System.Data.Common.DbParameter, ByVal DataSource As DbDataSourceItem)
    ' set the DbType of the parameter on the server
    If _NativeDbType > -1 Then
      DataSource.SetParameterNativeType(Parameter, _NativeDbType)
    Else
      Parameter.DbType = _DbType
    End If

    Parameter.Direction = _Direction
    Parameter.ParameterName = _ParameterName

    ' only set Size for string and binary types
    If _DbType = System.Data.DbType.Binary OrElse _DbType = System.Data.DbType.AnsiString OrElse _DbType = System.Data.DbType.AnsiStringFixedLength OrElse _DbType = System.Data.DbType.[String] OrElse _DbType = System.Data.DbType.StringFixedLength Then
      Parameter.Size = _Size
    End If

    Parameter.SourceColumn = _SourceColumn
    Parameter.SourceVersion = _SourceVersion
    Parameter.Value = _Value

    ' set UdtTypeName if using a SqlClient parameter
    If Not String.IsNullOrEmpty(_UdtType) Then
      DirectCast(Parameter, SqlParameter).UdtTypeName = _UdtType
    End If
  End Sub

  ''' <summary>Reads the parameter information from the Stream.</summary>
  ''' <param name="reader">A BinaryReader to get the parameter information from.</param>
  ''' <param name="dataSourceKey">The key of the data source to be accessed.</param>
  Friend Shared Function ReadDataFromStream(ByVal reader As System.IO.BinaryReader, ByVal dataSourceKey As String) As DbParameterDescriptor
    Dim dp As DbParameterDescriptor = New DbParameterDescriptor

    ' read from the stream and set the property values on this object
    dp._DbType = CType(reader.ReadInt32(), System.Data.DbType)
    dp._Direction = CType(reader.ReadInt32, System.Data.ParameterDirection)
    dp._NativeDbType = reader.ReadInt32()
    dp._ParameterName = reader.ReadString()
    dp._Size = reader.ReadInt32()
    dp._SourceColumn = reader.ReadString()
    dp._SourceVersion = CType(reader.ReadInt32, System.Data.DataRowVersion)

    ' set the Value depending on the flag indicating its type
    Select Case CType(reader.ReadInt32, ParameterValueType)
      Case ParameterValueType.DBNull
        dp._Value = DBNull.Value
      Case ParameterValueType.[Nothing]
        dp._Value = Nothing
      Case ParameterValueType.Exception
        dp._UdtType = reader.ReadString
        dp._Value = Helpers.DeserializeException(reader)
      Case ParameterValueType.Normal
        Select Case dp._DbType
          Case System.Data.DbType.[String], System.Data.DbType.AnsiString, System.Data.DbType.AnsiStringFixedLength, System.Data.DbType.StringFixedLength
            dp._Value = reader.ReadString
          Case System.Data.DbType.Binary
            dp._Value = reader.ReadBytes(reader.ReadInt32)
          Case System.Data.DbType.[Boolean]
            dp._Value = reader.ReadBoolean
          Case System.Data.DbType.[Byte]
            dp._Value = reader.ReadByte
          Case System.Data.DbType.Decimal, System.Data.DbType.Currency, System.Data.DbType.VarNumeric
            dp._Value = reader.ReadDecimal
          Case System.Data.DbType.Double
            dp._Value = reader.ReadDouble
          Case System.Data.DbType.Guid
            dp._Value = New Guid(reader.ReadString)
          Case System.Data.DbType.Int16
            dp._Value = reader.ReadInt16
          Case System.Data.DbType.Int32
            dp._Value = reader.ReadInt32
          Case System.Data.DbType.Int64
            dp._Value = reader.ReadInt64
          Case System.Data.DbType.SByte
            dp._Value = reader.ReadSByte()
          Case System.Data.DbType.Single
            dp._Value = reader.ReadSingle
          Case System.Data.DbType.UInt16
            dp._Value = reader.ReadUInt16()
          Case System.Data.DbType.UInt32
            dp._Value = reader.ReadUInt32()
          Case System.Data.DbType.UInt64
            dp._Value = reader.ReadUInt64()
          Case System.Data.DbType.Date, System.Data.DbType.DateTime, System.Data.DbType.[Time], System.Data.DbType.DateTime2
            ' check the configured serialization mode
            Select Case RequestProcessor.GetSerializationType(dataSourceKey)
              Case SerializationType.Utc, SerializationType.LocalClientUtcServer
                ' just read the date value and return
                dp._Value = New DateTime(reader.ReadInt64)
              Case Else
                Dim ticks As Long = reader.ReadInt64
                Try
                  dp._Value = TimeZone.CurrentTimeZone.ToLocalTime(New DateTime(ticks))
                Catch
                  dp._Value = New DateTime(ticks)
                End Try
            End Select
          Case System.Data.DbType.Xml
            dp._Value = reader.ReadString
          Case System.Data.DbType.DateTimeOffset
            dp._Value = New DateTimeOffset(reader.ReadInt64, New TimeSpan(reader.ReadInt64))
        End Select
    End Select

    Return dp
  End Function

  ''' <summary>Write the current Parameter to the output Stream.</summary>
  ''' <param name="writer">A BinaryWriter with which to write the object to the stream.</param>
  ''' <param name="dataSourceKey">The key of the data source to be accessed.</param>
  Friend Sub WriteDataToStream(ByVal writer As System.IO.BinaryWriter, ByVal dataSourceKey As String)
    writer.Write(CInt(_DbType))
    writer.Write(CInt(_Direction))
    writer.Write(_NativeDbType)
    writer.Write(_ParameterName)
    writer.Write(_Size)
    writer.Write(_SourceColumn)
    writer.Write(CInt(_SourceVersion))

    ' write the parameter value to the stream depending on the value and/or value type
    If _Value Is DBNull.Value Then
      writer.Write(CInt(ParameterValueType.DBNull))
    ElseIf _Value Is Nothing Then
      writer.Write(CInt(ParameterValueType.[Nothing]))
    ElseIf _DbType = System.Data.DbType.[Object] Then
      writer.Write(CInt(ParameterValueType.Exception))
      writer.Write(_UdtType)
      Helpers.SerializeException(writer, TryCast(_Value, Exception))
    Else
      writer.Write(CInt(ParameterValueType.Normal))

      ' Write the value to the binary writer based on the parameter type
      Select Case _DbType
        Case System.Data.DbType.Binary
          writer.Write(DirectCast(_Value, Byte()).Length)
          writer.Write(DirectCast(_Value, Byte()))
        Case System.Data.DbType.Date, System.Data.DbType.DateTime, System.Data.DbType.[Time], System.Data.DbType.DateTime2
          Select Case RequestProcessor.GetSerializationType(dataSourceKey)
            Case SerializationType.Utc, SerializationType.LocalClientUtcServer
              ' just write the date value out and return
              writer.Write(CDate(_Value).Ticks)
            Case Else
              Dim dt As Date = CDate(_Value)
              Try
                dt = System.TimeZone.CurrentTimeZone.ToUniversalTime(dt)
              Catch
                ' continue on
              End Try

              writer.Write(dt.Ticks)
          End Select
        Case System.Data.DbType.Guid
          writer.Write(DirectCast(_Value, Guid).ToString())
        Case System.Data.DbType.[Boolean]
          writer.Write(CBool(_Value))
        Case System.Data.DbType.[Byte]
          writer.Write(CByte(_Value))
        Case System.Data.DbType.Decimal, System.Data.DbType.Currency, System.Data.DbType.VarNumeric
          writer.Write(CDec(_Value))
        Case System.Data.DbType.Double
          writer.Write(CDbl(_Value))
        Case System.Data.DbType.Int16
          writer.Write(CShort(_Value))
        Case System.Data.DbType.Int32
          writer.Write(CInt(_Value))
        Case System.Data.DbType.Int64
          writer.Write(CLng(_Value))
        Case System.Data.DbType.SByte
          writer.Write(CSByte(_Value))
        Case System.Data.DbType.Single
          writer.Write(CSng(_Value))
        Case System.Data.DbType.[String], System.Data.DbType.AnsiString, System.Data.DbType.AnsiStringFixedLength, System.Data.DbType.StringFixedLength, System.Data.DbType.Xml
          writer.Write(CStr(_Value))
        Case System.Data.DbType.UInt16
          writer.Write(CUShort(_Value))
        Case System.Data.DbType.UInt32
          writer.Write(CUInt(_Value))
        Case System.Data.DbType.UInt64
          writer.Write(CULng(_Value))
        Case System.Data.DbType.DateTimeOffset
          writer.Write(CType(_Value, DateTimeOffset).Ticks)
          writer.Write(CType(_Value, DateTimeOffset).Offset.Ticks)
      End Select
    End If
  End Sub
End Class
