' Represents a row keyed by invoice, client and underwriter IDs that carries a unique ID string,
' which starts as "FP:" plus a new UUID. The constructor loads an existing row for the three keys
' through ConstructInner, and a stored UniqueID replaces the generated one. Save writes only while
' the object is new, and Commit checks every key before opening the row for writing.
Option Explicit On

Public Class clsFundMLInvoice

    Private mIsNew As Boolean = True

    Private mInvoiceID As Integer
    Private mClientID As Integer
    Private mUnderwriterID As Integer
    ''' <summary>
    ''' Generated for every instance, then overwritten if a row is loaded.
    ''' </summary>
    Private mUniqueID As String = "FP:" & NewUuid()

    Private ReadOnly Property FundMLInvoiceSQL As String
        Get
            Return "SELECT * FROM FundMLInvoice " &
                   "WHERE InvoiceID = " & mInvoiceID &
                   " AND ClientID = " & mClientID &
                   " AND UnderwriterID = " & mUnderwriterID
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    Public Sub New(ByVal invoiceID As Integer, ByVal clientID As Integer, ByVal underwriterID As Integer)
        ' Any non-positive key returns before any field is set, leaving all three IDs at zero;
        ' Commit would then throw on InvoiceID.
        If invoiceID <= 0 Then Exit Sub
        If clientID <= 0 Then Exit Sub
        If underwriterID <= 0 Then Exit Sub

        mInvoiceID = invoiceID
        mClientID = clientID
        mUnderwriterID = underwriterID
        ' The fields are set first because FundMLInvoiceSQL builds its WHERE clause from them.
        ConstructInner(FundMLInvoiceSQL)
    End Sub


    Private Sub ConstructInner(ByVal sql As String)
        Dim prsFundMLInvoice = OpenReadOnly(sql)
        If prsFundMLInvoice.EOF Then Exit Sub

        mInvoiceID = prsFundMLInvoice.IntegerField("InvoiceID")
        mClientID = prsFundMLInvoice.IntegerField("ClientID")
        mUnderwriterID = prsFundMLInvoice.IntegerField("UnderwriterID")
        mUniqueID = prsFundMLInvoice.StringField("UniqueID")

        prsFundMLInvoice = Nothing
        mIsNew = False
    End Sub

    Public ReadOnly Property InvoiceID As Integer
        Get
            Return mInvoiceID
        End Get
    End Property

    Public ReadOnly Property UnderwriterID As Integer
        Get
            Return mUnderwriterID
        End Get
    End Property

    Public ReadOnly Property ClientID As Integer
        Get
            Return mClientID
        End Get
    End Property

    Public ReadOnly Property UniqueID As String
        Get
            Return mUniqueID
        End Get
    End Property

    Public Sub Save()
        ' A loaded object is never written again, and a second Save does nothing because the flag
        ' has been cleared.
        If mIsNew Then Commit()
        mIsNew = False
    End Sub

    Private Sub Commit()
        If InvoiceID <= 0 Then Throw New clsAssert("FundMLInvoice.InvoiceID = " & InvoiceID)
        If ClientID <= 0 Then Throw New clsAssert("FundMLInvoice.ClientID = " & ClientID)
        If UnderwriterID <= 0 Then Throw New clsAssert("FundMLInvoice.UnderwriterID = " & UnderwriterID)
        ' Len of Nothing is 0 in VB, so both an empty UniqueID and a Nothing UniqueID fail here.
        If Len(UniqueID) <= 0 Then Throw New clsAssert("FundMLInvoice.UniqueID = " & UniqueID)

        Using prs As clsRecordset = OpenReadWrite(FundMLInvoiceSQL)
            With prs
                ' A row is added only when none matches the three keys; otherwise the matching row
                ' is rewritten with the same keys and this UniqueID.
                If .EOF Then .AddNew()

                .IntegerField("InvoiceID") = mInvoiceID
                .IntegerField("ClientID") = mClientID
                .IntegerField("UnderwriterID") = mUnderwriterID
                .StringField("UniqueID") = mUniqueID

                .Update()
            End With
        End Using
    End Sub

End Class
