' Wraps a DataRow so callers read and write columns by name as typed values. Each plain property
' turns a database null into a default (empty string, 0, False), while its Nullable partner
' returns Nothing instead. The plain properties always go through their Nullable partners, which
' check the column's DataType to pick the stored form, so a Boolean can live in an integer column
' and a Decimal in a Double column. clsRecordsetColumn maps a DataColumn's type to
' RecordsetColumnType. The constructor or SetRow must supply the row before any field is used.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports EvveLioNowClientWebService

Public Class clsRecordsetRow

  ' Equivalent to an ADO Recordset Row object
  Private mRow As DataRow

  Friend Sub New(row As DataRow)
    Me.mRow = row
  End Sub

  ' Default constructor needs to be available
  ' so Derived Class can supply its own constructor
  Protected Sub New()
  End Sub

  ''' <summary>
  ''' Lets a derived class that used the parameterless constructor attach its row later; every field
  ''' accessor dereferences mRow, so this must run before any field is read or written.
  ''' </summary>
  Protected Sub SetRow(row As DataRow)
    mRow = row
  End Sub

  ''' <summary>
  ''' As the default property, row("Name") reads a string; a null column reads as "", and assigning
  ''' Nothing stores "" rather than a database null.
  ''' </summary>
  Default Public Property StringField(name As String) As String
    Get
      Return If(NullableStringField(name), "")
    End Get
    Set(value As String)
      NullableStringField(name) = If(value, "")
    End Set
  End Property

  Public Property NullableStringField(name As String) As String
    Get
      Return mRow.Field(Of String)(name)
    End Get
    Set(rhs As String)
      mRow.SetField(name, rhs)
    End Set
  End Property

  Public Property IntegerField(name As String) As Integer
    Get
      Return If(NullableIntegerField(name), 0)
    End Get
    Set(rhs As Integer)
      NullableIntegerField(name) = rhs
    End Set
  End Property

  ''' <summary>
  ''' Int16 columns are read as Int16? and widened, because Field(Of Integer?) cannot unbox a stored
  ''' Int16 and would throw an InvalidCastException.
  ''' </summary>
  Public Property NullableIntegerField(name As String) As Integer?
    Get
      'Additional data type (shortint) required to read the Client Compliance Type field in SmartMark
      If mRow.Table.Columns(name).DataType Is GetType(Int16) Then
        Return mRow.Field(Of Int16?)(name)
      Else
        Return mRow.Field(Of Integer?)(name)
      End If
    End Get

    Set(rhs As Integer?)
      mRow.SetField(name, rhs)
    End Set
  End Property

  Public Property BooleanField(name As String) As Boolean
    Get
      Return If(NullableBooleanField(name), False)
    End Get

    Set(rhs As Boolean)
      NullableBooleanField(name) = rhs
    End Set
  End Property

  ''' <summary>
  ''' The column type decides the storage: Boolean columns are used directly, and any other column
  ''' type goes through the integer conversion below.
  ''' </summary>
  Public Property NullableBooleanField(name As String) As Boolean?
    Get
      If mRow.Table.Columns(name).DataType Is GetType(Boolean) Then
        Return NullableBooleanFieldBoolean(name)
      Else
        Return NullableBooleanFieldInteger(name)
      End If
    End Get

    Set(rhs As Boolean?)
      If mRow.Table.Columns(name).DataType Is GetType(Boolean) Then
        NullableBooleanFieldBoolean(name) = rhs
      Else
        NullableBooleanFieldInteger(name) = rhs
      End If
    End Set
  End Property

  Private Property NullableBooleanFieldBoolean(name As String) As Boolean?
    Get
      Return mRow.Field(Of Boolean?)(name)
    End Get

    Set(rhs As Boolean?)
      mRow.SetField(name, rhs)
    End Set
  End Property

  ''' <summary>
  ''' Integer columns are read as true for any non-zero value, so both 1 and -1 give True. Writes
  ''' store -1 for True and 0 for False, and Nothing stays null.
  ''' </summary>
  Private Property NullableBooleanFieldInteger(name As String) As Boolean?
    Get
      Dim v As Integer? = NullableIntegerField(name)
      Dim res As Boolean? = Nothing
      If v.HasValue() Then res = (v.Value <> 0)
      Return res
    End Get

    Set(rhs As Boolean?)
      If rhs.HasValue() Then
        NullableIntegerField(name) = If(rhs.Value(), -1, 0)
      Else
        NullableIntegerField(name) = Nothing
      End If
    End Set
  End Property

  Public Property DoubleField(name As String) As Double
    Get
      Return If(NullableDoubleField(name), 0)
    End Get
    Set(value As Double)
      NullableDoubleField(name) = value
    End Set
  End Property

  ''' <summary>
  ''' Non-Double columns are read as Decimal and widened to Double, so a Decimal 12.50 comes back as
  ''' 12.5.
  ''' </summary>
  Public Property NullableDoubleField(name As String) As Double?
    Get
      If mRow.Table.Columns(name).DataType Is GetType(Double) Then
        Return mRow.Field(Of Double?)(name)
      Else
        Dim value As Decimal? = mRow.Field(Of Decimal?)(name)
        If value.HasValue() Then
          Return value.Value
        Else
          Return Nothing
        End If
      End If
    End Get
    Set(rhs As Double?)
      If rhs.HasValue() Then
        If mRow.Table.Columns(name).DataType Is GetType(Double) Then
          mRow.SetField(name, rhs.Value())
        Else
          ' Non-Double columns are passed through CDec and Round2 before storage, so the stored
          ' value can differ from the assigned Double.
          mRow.SetField(name, Round2(CDec(rhs.Value())))
        End If
      Else
        mRow.SetField(name, rhs)
      End If
    End Set
  End Property

  Public Property DecimalField(name As String) As Decimal
    Get
      Return If(NullableDecimalField(name), 0)
    End Get
    Set(rhs As Decimal)
      NullableDecimalField(name) = rhs
    End Set
  End Property

  Public Property NullableDecimalField(name As String) As Decimal?
    Get
      If mRow.Table.Columns(name).DataType Is GetType(Double) Then
        Dim value As Double? = mRow.Field(Of Double?)(name)
        If value.HasValue() Then
          Return CDec(value.Value)
        Else
          Return Nothing
        End If
      Else
        Return mRow.Field(Of Decimal?)(name)
      End If
    End Get
    Set(rhs As Decimal?)
      If rhs.HasValue() Then
        If mRow.Table.Columns(name).DataType Is GetType(Double) Then
          mRow.SetField(name, Convert.ToDouble(rhs.Value()))
        Else
          mRow.SetField(name, Round2(rhs.Value()))
        End If
      Else
        mRow.SetField(name, rhs)
      End If
    End Set
  End Property

  Public Property CurrencyField(name As String) As Decimal
    Get
      Return If(NullableCurrencyField(name), 0)
    End Get
    Set(rhs As Decimal)
      NullableCurrencyField(name) = rhs
    End Set
  End Property

  ''' <summary>
  ''' Applies Round2 on both read and write on top of NullableDecimalField. For non-Double columns,
  ''' that property applies Round2 again on write.
  ''' </summary>
  Public Property NullableCurrencyField(name As String) As Decimal?
    Get
      Dim value As Decimal? = Me.NullableDecimalField(name)
      If value.HasValue() Then
        Return Round2(value.Value())
      Else
        Return Nothing
      End If
    End Get
    Set(rhs As Decimal?)
      If rhs.HasValue() Then
        Me.NullableDecimalField(name) = Round2(rhs.Value())
      Else
        Me.NullableDecimalField(name) = Nothing
      End If
    End Set
  End Property

  ''' <summary>
  ''' This has no default, unlike the other non-nullable properties: a null column throws clsAssert,
  ''' so use NullableDateField where nulls can occur.
  ''' </summary>
  Public Property DateField(name As String) As DateTime
    Get
      Dim value As Date? = NullableDateField(name)
      If Not value.HasValue() Then Throw New clsAssert("DateField will not convert a Null value.")
      Return value.Value
    End Get
    Set(rhs As Date)
      NullableDateField(name) = rhs
    End Set
  End Property

  Public Property NullableDateField(name As String) As Date?
    Get
      Return mRow.Field(Of Date?)(name)
    End Get

    Set(rhs As Date?)
      mRow.SetField(name, rhs)
    End Set
  End Property

  Public Property BytesField(name As String) As Byte()
    Get
      Return mRow.Field(Of Byte())(name)
    End Get
    Set(rhs As Byte())
      mRow.SetField(name, rhs)
    End Set
  End Property

  ''' <summary>
  ''' Stores the image as the column's byte array, converting through BytesField in both directions.
  ''' </summary>
  Public Property ImageField(name As String) As Image
    Get
      Return BytesToImage(BytesField(name))
    End Get
    Set(rhs As Image)
      BytesField(name) = ImageToBytes(rhs)
    End Set
  End Property

  Public Property ObjectField(name As String) As Object
    Get
      Return mRow.Field(Of Object)(name)
    End Get
    Set(rhs As Object)
      mRow.SetField(name, rhs)
    End Set
  End Property

End Class

Public NotInheritable Class clsRecordsetColumn

  ' Equivalent to an ADODB.RecordsetColumn

  Private mColumn As DataColumn

  Public Sub New(column As DataColumn)
    mColumn = column
  End Sub

  Public ReadOnly Property Name As String
    Get
      Return mColumn.ColumnName
    End Get
  End Property

  ''' <summary>
  ''' Double and Decimal both map to RecordsetColumnType.Double. Int16 is not listed, so it throws
  ''' clsAssert like any other unlisted type, even though NullableIntegerField can read it.
  ''' </summary>
  Public ReadOnly Property Type As RecordsetColumnType
    Get
      With mColumn.DataType
        If .Equals(GetType(String)) Then
          Return RecordsetColumnType.String
        ElseIf .Equals(GetType(Int32)) Then
          Return RecordsetColumnType.Integer
        ElseIf .Equals(GetType(Double)) Then
          Return RecordsetColumnType.Double
        ElseIf .Equals(GetType(Decimal)) Then
          Return RecordsetColumnType.Double
        ElseIf .Equals(GetType(Date)) Then
          Return RecordsetColumnType.Date
        ElseIf .Equals(GetType(Boolean)) Then
          Return RecordsetColumnType.Boolean
        ElseIf .Equals(GetType(Byte())) Then
          Return RecordsetColumnType.Binary
        Else
          Throw New clsAssert("Unknown recordset column type.")
        End If
      End With
    End Get
  End Property

  ''' <summary>
  ''' Integer division truncates the result. For example, MaxLength 101 gives 50, and the DataColumn
  ''' default of -1 (no limit) gives 0.
  ''' </summary>
  Public ReadOnly Property MaxChars As Integer
    Get
      If Type <> RecordsetColumnType.String Then Throw New clsAssert("StringLength can only be called for String columns.")
      ' mColumn.MaxLength is in bytes although its denoted characters in the code. Number of characters is twice the number of bytes for a string.
      Return mColumn.MaxLength \ 2
    End Get
  End Property

End Class
