''' <summary>
''' Holds one risk transaction built from a recordset row: its IDs, client balance, invoice
''' reference and a set of premium amounts, plus the linked risk, built on demand. SqlByParentID
''' builds the query for all RiskTran rows of one invoice, ordered by the risk's section and then by
''' risk ID. ClientBalance and InvoiceReference raise the change flag only when the new value
''' differs; assigning Risk or Premium raises nothing.
''' </summary>
Public Class clsRiskTransaction

    Public Shared Function SqlByParentID(parentID As Integer) As String
        Return "SELECT RiskTran.* " &
                "FROM RiskTran " &
                    "INNER JOIN Risk ON RiskTran.RiskID = Risk.RiskID " &
                "WHERE RiskTran.InvoiceID = " & parentID & " " &
                "ORDER BY Risk.SectionID, RiskTran.RiskID"
    End Function

    Private mIsNew As Boolean = True
    Private mIsDirty As Boolean

    Private mRisk As clsRisk
    Private mRiskTranID As Integer
    Private mRiskID As Integer
    Private mInvoiceID As Integer
    Private mClientBalance As Decimal
    Private mInvoiceReference As String = ""
    Private mPremium As clsPremium = New clsPremium()

    ''' <summary>
    ''' A Nothing recordset leaves every field at its default. Each Premium member is read from the
    ''' RiskTran column of the same name.
    ''' </summary>
    Public Sub New(rec As clsRecordset)
        If rec Is Nothing Then Return
        With rec
            mRiskTranID = .IntegerField("RiskTranID")
            mInvoiceID = .IntegerField("InvoiceID")
            mRiskID = .IntegerField("RiskID")
            mClientBalance = .CurrencyField("ClientBalance")
            mInvoiceReference = .StringField("InvoiceReference")
            ' Properties without a setter are skipped, and any writable property later added to
            ' clsPremium is filled here by its own name with no change to this loop.
            For Each member In GetType(clsPremium).GetProperties().Where(Function(p) p.CanWrite)
                member.SetValue(mPremium, .CurrencyField(member.Name))
            Next
        End With
    End Sub

    Public Property Risk As clsRisk
        Get
            ' Built from mRiskID on the first read only; a risk assigned through the setter is
            ' returned as given and never rebuilt.
            If mRisk Is Nothing Then mRisk = New clsRisk(mRiskID)
            Return mRisk
        End Get
        Set(value As clsRisk)
            mRisk = value
        End Set
    End Property

    Public Property ClientBalance As Decimal
        Get
            Return mClientBalance
        End Get
        Set(value As Decimal)
            If mClientBalance <> value Then
                mClientBalance = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property Premium As clsPremium
        Get
            Return mPremium
        End Get
        Set(value As clsPremium)
            mPremium = value
        End Set
    End Property

    Public Property InvoiceReference As String
        Get
            Return mInvoiceReference
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so assigning Nothing over an
            ' empty reference leaves the transaction unchanged.
            If mInvoiceReference <> value Then
                mInvoiceReference = value
                mIsDirty = True
            End If
        End Set
    End Property

End Class
