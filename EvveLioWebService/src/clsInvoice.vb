''' <summary>
''' Loads one Invoice row by id into fields and exposes each as a property whose setter marks the
''' object dirty only when the value changes. The constructor leaves every field at its default for
''' an id of zero or less; otherwise it opens a read-only recordset from SqlByID and copies the
''' columns across. RiskTrans builds the invoice's risk transactions lazily from the invoice id.
''' </summary>
Public Class clsInvoice

    ''' <summary>
    ''' Shared so the query can be built without an instance; the Integer id is appended as text,
    ''' for example 42 gives "... WHERE InvoiceID  = 42".
    ''' </summary>
    Public Shared Function SqlByID(id As Integer) As String
        Return "SELECT * FROM Invoice WHERE InvoiceID  = " & id
    End Function

    Public Sub New(invoiceID As Integer)
        ' An id of zero or less gives a blank invoice: zero ids, an empty number and default
        ' dates.
        If invoiceID <= 0 Then Exit Sub

        mInvoiceID = invoiceID
        Dim rec As clsRecordset = modDatabase.OpenReadOnly(SqlByID(mInvoiceID))
        ' The id read back from the row replaces the one passed in.
        mInvoiceID = rec.IntegerField("InvoiceID")
        mPolicyID = rec.IntegerField("PolicyID")
        mCategory = rec.InvoiceCategoryField("InvCategID")
        mInceptionDate = rec.DateField("InceptionDate")
        mExpiryDate = rec.DateField("ExpiryDate")
        mInvoiceNumber = rec("InvoiceNumber")

        rec = Nothing
    End Sub

    Private mIsNew As Boolean = True
    Private mIsDirty As Boolean

    Private mInvoiceID As Integer

    Public Property InvoiceID As Integer
        Get
            Return mInvoiceID
        End Get
        Set(value As Integer)
            ' Changing the id only marks the invoice dirty; it does not reload the other fields.
            If mInvoiceID = value Then Exit Property
            mInvoiceID = value
            mIsDirty = True
        End Set
    End Property

    Private mPolicyID As Integer

    Public Property PolicyID As Integer
        Get
            Return mPolicyID
        End Get
        Set(value As Integer)
            If mPolicyID = value Then Exit Property
            mPolicyID = value
            mIsDirty = True
        End Set
    End Property


    Private mInvoiceNumber As String = ""

    Public Property InvoiceNumber As String
        Get
            Return mInvoiceNumber
        End Get
        Set(value As String)
            If mInvoiceNumber = value Then Exit Property
            mInvoiceNumber = value
            mIsDirty = True
        End Set
    End Property


    Private mRiskTrans As clsRiskTransactions
    Public ReadOnly Property RiskTrans As clsRiskTransactions
        Get
            ' Built once, from the id at the time of first read; a later change to InvoiceID does
            ' not rebuild it, so it keeps the earlier id.
            If mRiskTrans Is Nothing Then mRiskTrans = New clsRiskTransactions(mInvoiceID)
            Return mRiskTrans
        End Get
    End Property

    Private mCategory As strInvoiceCategory

    Public Property Category As strInvoiceCategory
        Get
            Return mCategory
        End Get
        Set(value As strInvoiceCategory)
            If mCategory = value Then Exit Property
            mCategory = value
            mIsDirty = True
        End Set
    End Property

    Private mInceptionDate As Date

    Public Property InceptionDate As Date
        Get
            Return mInceptionDate
        End Get
        Set(value As Date)
            If mInceptionDate = value Then Exit Property
            mInceptionDate = value
            mIsDirty = True
        End Set
    End Property

    Private mExpiryDate As Date

    Public Property ExpiryDate As Date
        Get
            Return mExpiryDate
        End Get
        Set(value As Date)
            If mExpiryDate = value Then Exit Property
            mExpiryDate = value
            mIsDirty = True
        End Set
    End Property

End Class
