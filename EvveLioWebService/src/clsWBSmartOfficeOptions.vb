''' <summary>
''' Options are read once at construction. Later database changes are not seen by this instance.
''' </summary>
Public Class clsWBSmartOfficeOptions

    ''' <summary>
    ''' Each field holds one option value read once by the constructor, with 0 standing for an
    ''' option that is absent or blank.
    ''' </summary>
    Private mVendorID As Integer
    Private mOfficeID As Integer
    Private mAccountManager As Integer
    Private mClientGroup As Integer
    Private mAssociate As Integer

    ''' <summary>
    ''' Runs one query per option, five in all; a non-numeric value in any of them stops
    ''' construction with an exception.
    ''' </summary>
    Public Sub New()
        mVendorID = ReturnOptionValue("VendorID")
        mOfficeID = ReturnOptionValue("OfficeID")
        mAccountManager = ReturnOptionValue("DefaultAccountManager")
        mClientGroup = ReturnOptionValue("DefaultClientGroup")
        mAssociate = ReturnOptionValue("DefaultAssociate")
    End Sub

    Private Function ReturnOptionValue(optionName As String) As Integer
        Const SQL As String = "SELECT OptionValue FROM SmartOfficeOption WHERE OptionName = "

        Dim rec As clsRecordset

        ' Only the current (first) row is read, so if several rows share an option name, the first
        ' one the query returns wins.
        rec = OpenReadOnly(SQL & SQLQuote(optionName))
        ' A missing option or empty value gives 0. Non-numeric text makes the conversion below
        ' throw.
        If rec.EOF OrElse String.IsNullOrEmpty(rec("OptionValue")) Then

            Return 0
        Else
            Return CType(rec("OptionValue"), Integer)
        End If
    End Function


    ''' <summary>
    ''' The stored integer is returned as its decimal text, so an option value of 42 reads as "42"
    ''' and a missing option as "0".
    ''' </summary>
    Public ReadOnly Property VendorID As String
        Get
            Return mVendorID
        End Get
    End Property

    Public ReadOnly Property OfficeID As String
        Get
            Return mOfficeID
        End Get
    End Property

    Public ReadOnly Property DefaultAccountManager As Integer
        Get
            Return mAccountManager
        End Get
    End Property


    Public ReadOnly Property DefaultAssociate As Integer
        Get
            Return mAssociate
        End Get
    End Property

    Public ReadOnly Property DefaultClientGroup As Integer
        Get
            Return mClientGroup
        End Get
    End Property
End Class
