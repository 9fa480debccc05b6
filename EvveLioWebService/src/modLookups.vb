Imports System.Web.Services

Public Module modLookups

  Public ReadOnly Property GetClientIDFromExternalClientID(externalClientID As Integer, useInvoiceLoop As Boolean) As Integer
    Get
      Dim sql As String = "SELECT ClientID FROM Client WHERE ExternalClientID = " & externalClientID
      Dim rs As clsRecordset = OpenReadOnly(sql)
      If rs.EOF Then
        If Not useInvoiceLoop Then
          'In this case, there is a problem - but only raised when an attempt is made to create an invoice for a non-existent client.
          GetClientIDFromExternalClientID = 0
        Else
          ' With the invoice loop, an unmatched external ID is returned unchanged as the client
          ' ID, not as 0.
          GetClientIDFromExternalClientID = externalClientID
        End If
      Else
        GetClientIDFromExternalClientID = rs.IntegerField("ClientID")
      End If
    End Get
  End Property

  Public ReadOnly Property GetClientIDFromInvoiceID(invoiceID As Integer) As Integer
    Get
      'Duplicate Invoice Numbers - Modify this to prevent an error when two clients have the same invoice number.
      '            Currently, when called from back office confirms processing, (AccConfirms), we could update the
      '            invoice for the other client. This function should be passed a client ID and some means existed
      '            for passing back invoice exists for supplied invoice ID / GetInvoiceIDFromClientIDAndInvNumber.
      GetClientIDFromInvoiceID = OpenReadOnly("SELECT MAX(Risk.ClientID) AS MaxClientID FROM Risk, RiskTran " &
        "WHERE Risk.RiskID = RiskTran.RiskID AND RiskTran.InvoiceID = " & invoiceID).IntegerField("MaxClientID")
      ' MAX picks a single client when several share the invoice. An invoice with no risk rows
      ' gives NULL, which IntegerField reads as 0. Debug.Assert only checks this in debug builds.
      Debug.Assert(GetClientIDFromInvoiceID > 0)
    End Get
  End Property

  Public ReadOnly Property GetClientGroupIDFromCode(code As String) As Integer
    Get
      Dim rs As clsRecordset = OpenReadOnly("SELECT ClientGroupID FROM ClientGroup WHERE Code = " & SQLQuote(code))
      If rs.EOF Then
        ' An unknown or empty code falls back to the configured default group instead of 0. The
        ' account manager and associate lookups below follow the same rule.
        GetClientGroupIDFromCode = gWBSmartOfficeOptions.DefaultClientGroup
      Else
        GetClientGroupIDFromCode = rs.IntegerField("ClientGroupID")
      End If
    End Get
  End Property

  Public ReadOnly Property GetAccountManagerIDFromCode(code As String) As Integer
    Get
      Dim rs As clsRecordset = OpenReadOnly("SELECT AccountManagerID FROM AccountManager WHERE Code = " & SQLQuote(code))
      If rs.EOF Then
        GetAccountManagerIDFromCode = gWBSmartOfficeOptions.DefaultAccountManager
      Else
        GetAccountManagerIDFromCode = rs.IntegerField("AccountManagerID")
      End If
    End Get
  End Property

  Public ReadOnly Property GetAssociateIDFromCode(code As String) As Integer
    Get
      Dim rs As clsRecordset = OpenReadOnly("SELECT SubInterID FROM SubInter WHERE Code = " & SQLQuote(code))
      If rs.EOF Then
        GetAssociateIDFromCode = gWBSmartOfficeOptions.DefaultAssociate
      Else
        GetAssociateIDFromCode = rs.IntegerField("SubInterID")
      End If
    End Get
  End Property

  Public ReadOnly Property GetInvoiceIDFromClientIDAndInvNumber(clientID As Integer, invoiceNumber As String, useInvoiceLoop As Boolean) As Integer
    Get
      'Duplicate Invoice Numbers - Modify this to include the client ID, reverse confirm is only invoked with an invoice number.
      Dim sql As String = "SELECT MAX(Invoice.InvoiceID) AS MaxInvoiceID FROM ((Invoice INNER JOIN RiskTran ON " &
        "RiskTran.InvoiceID = Invoice.InvoiceID) INNER JOIN Risk On Risk.RiskID = RiskTran.RiskID)"
      ' With the invoice loop the match is on ClientID mod 100000. For example, ClientIDs 7 and
      ' 100007 both match a clientID of 7.
      If useInvoiceLoop Then
        'Basing on each broker's proportional occurence of debtor/creditor invoice numbers, calculate the modulus below to reduce
        ' the number of collisions. I arbitrarily chose 100000 - the modulus should be tested in advance to reduce select times.
        sql = sql & " WHERE " & SQLMod("Risk.ClientID", 100000) & " = " & clientID
      Else
        sql = sql & " WHERE Risk.ClientID = " & clientID
      End If
      sql = sql & " AND Invoice.InvoiceNumber = " & SQLQuote(invoiceNumber)
      ' When nothing matches, MAX returns NULL and the result is 0, so 0 means no invoice found.
      GetInvoiceIDFromClientIDAndInvNumber = OpenReadOnly(sql).IntegerField("MaxInvoiceID")
      'Because the RiskTran content of the earlier calculation isn't handled in the original, the invoice reference and
      '      the invoice id could fail to match up - to be resolved later, but I'll bet the original's response is non-deterministic.
      ' Select invoice with the highest id and assume that this is the most recent.
      ' The invoice number is quoted here as I want to match regardless of case.
    End Get
  End Property

  Public ReadOnly Property GetInvoiceReferenceFromClientIDAndInvNumber(clientID As Integer, invoiceID As Integer) As String
    Get
      'This variant of ReversConfirm does not know whether the invoice number or reference is being supplied, here we assume that
      'invoice number is supplied and then lookup reference. (Earlier mod above handles the opposite case)
      'Temporarily confine the invoice reference to the earlier selected invoice id (earlier, clientid isn't found in RiskTran, might it be better to lookup RiskTran only?)
      Dim sql As String = "SELECT MAX(RiskTran.InvoiceReference) AS InvoiceReference FROM RiskTran " &
        "INNER JOIN Risk ON Risk.RiskID = RiskTran.RiskID WHERE Risk.ClientID = " & clientID &
        " AND RiskTran.InvoiceID = " & invoiceID
      ' A NULL from MAX comes back as "" through the default string indexer.
      GetInvoiceReferenceFromClientIDAndInvNumber = OpenReadOnly(sql)("InvoiceReference")
    End Get
  End Property

  '''<summary>Get a list of invoices for the specified client which have a non trivial balance.</summary>
  Public Function GetClientInvoices(clientID As Integer) As List(Of clsInvoice)
    Dim result As New List(Of clsInvoice)

    'sMatchTotalsSQL
    Dim sql As String = "SELECT Invoice.InvoiceID FROM Policy, Invoice, " &
      "RiskTran, Risk WHERE Risk.ClientID = " & clientID &
      " AND Policy.PolicyID = Invoice.PolicyID AND Invoice.InvoiceID = RiskTran.InvoiceID " &
      "AND RiskTran.RiskID = Risk.RiskID GROUP BY  Invoice.InvoiceID HAVING ABS(Sum(RiskTran.ClientBalance)) > 0.001" &
      " ORDER BY Invoice.InvoiceID"
    ' The 0.001 threshold treats invoices whose balance nets to zero within rounding as settled.
    ' Invoices are returned in ascending InvoiceID order.
    Dim rs As clsRecordset = OpenReadOnly(sql)
    While Not rs.EOF
      result.Add(New clsInvoice(rs.IntegerField("InvoiceID")))
      rs.MoveNext()
    End While
    rs = Nothing

    Return result
  End Function

  Public ReadOnly Property GetClientIDFromClientCode(code As String) As Integer
    Get
      Dim rs As clsRecordset = OpenReadOnly("SELECT ClientID FROM Client WHERE Code = " & SQLQuote(code))
      If rs.EOF Then
        ' Returns 0 when no client has this code, so 0 means not found.
        Return 0
      Else
        Return rs.IntegerField("ClientID")
      End If
    End Get
  End Property

  Public ReadOnly Property GetBalanceFromClientIDAndInvoiceID(clientID As Integer, isBalanceOutstanding As Boolean, useInvoiceLoop As Boolean, Optional invoiceID As Integer = 0) As Decimal
    Get
      Dim cID As Integer
      ' The client is taken from the invoice only when both an invoice ID is given and the invoice
      ' loop is on. Otherwise clientID is used as passed.
      If invoiceID > 0 And useInvoiceLoop Then
        cID = GetClientIDFromInvoiceID(invoiceID)
      Else
        cID = clientID
      End If
      Dim sql As String = "SELECT SUM(RiskTran.ClientBalance) AS ClientBalance FROM RiskTran, Risk " &
        "WHERE RiskTran.RiskID = Risk.RiskID AND RiskTran.ClientBalance <> 0 AND"
      If isBalanceOutstanding Then
        If useInvoiceLoop Then
          ' Uses the same ClientID mod 100000 match as the invoice lookup, so balances of clients
          ' whose IDs differ by multiples of 100000 are summed together.
          sql = sql & SQLMod(" Risk.ClientID", 100000) & " = " & cID
        Else
          sql = sql & " Risk.ClientID = " & cID
        End If
      Else
        ' This branch filters by invoice as well. With the default invoiceID of 0, only rows whose
        ' InvoiceID is 0 are summed.
        sql = sql & " Risk.ClientID = " & cID & " AND RiskTran.InvoiceID = " & invoiceID
      End If
      ' SUM over no rows is NULL, which CurrencyField reads as 0.
      GetBalanceFromClientIDAndInvoiceID = OpenReadOnly(sql).CurrencyField("ClientBalance")
    End Get
  End Property

  ''' <summary>
  ''' Read-increment-write on the SequenceNumber row. A CurrentValue of 41 returns 42 and stores 42,
  ''' so the stored value is always the last number issued.
  ''' </summary>
  Public Function GetNextSequenceNumber(sequenceID As SequenceNumber) As Integer
    Using rs As clsRecordset = OpenReadWrite("SELECT SequenceNumberID, CurrentValue FROM SequenceNumber " &
        "WHERE SequenceNumberID = " & sequenceID)
      Dim value As Integer
      With rs
        value = .IntegerField("CurrentValue") + 1
        .IntegerField("CurrentValue") = value
        .Update()
      End With

      Return value
    End Using
  End Function

  Public ReadOnly Property GetComplianceTypeDescriptionFromType(complianceType As String) As String
    Get
      ' Anything other than 0, 1 or 2 yields an empty string. The cases are text, so empty or
      ' non-numeric text is not converted to a number.
      Select Case complianceType
        Case "0"
          'Will be Unknown
          Return "Unknown"
        Case "1"
          Return "Retail"
        Case "2"
          Return "Wholesale"
        Case Else
          Return String.Empty
      End Select
    End Get
  End Property

  Public ReadOnly Property GetAccountManagerAbbrevFromID(id As Integer) As String
    Get
      Dim rs As clsRecordset = OpenReadOnly("SELECT Abbrev FROM AccountManager WHERE AccountManagerID = " & id)
      If rs.EOF Then
        Return ""
      Else
        Return rs("Abbrev")
      End If
    End Get
  End Property

  Public ReadOnly Property GetAssociateAbbrevFromID(associateID As Integer) As String
    Get
      Dim rs As clsRecordset
      rs = OpenReadOnly("SELECT Abbrev FROM SubInter WHERE SubInterID = " & associateID)
      If rs.EOF = False Then
        Return rs("Abbrev")
      Else
        Return String.Empty
      End If
    End Get
  End Property

  Public ReadOnly Property GetUserCodeFromID(id As Integer) As String
    Get
      Dim rs As clsRecordset
      rs = OpenReadOnly("SELECT UserCode FROM wb_User WHERE UserID = " & id)
      If rs.EOF Then
        Return String.Empty
      Else
        Return rs("UserCode")
      End If
    End Get
  End Property

  Public ReadOnly Property GetUserIDFromCode(code As String) As Integer
    Get
      Dim rs As clsRecordset
      rs = OpenReadOnly("SELECT UserID FROM wb_User WHERE UserCode = " & SQLQuote(code))
      If rs.EOF Then
        Return 0
      Else
        Return rs.IntegerField("UserID")
      End If
    End Get
  End Property

  Public ReadOnly Property GetFunderBrokerCodeFromID(funderID As Integer) As String
    Get
      Dim rs As clsRecordset = OpenReadOnly("SELECT BrokerCode FROM FundMLFunder WHERE FundMLFunderID = " & funderID)
      If rs.EOF Then
        Return String.Empty
      Else
        Return rs("BrokerCode")
      End If
    End Get
  End Property

  Public ReadOnly Property GetMaxSortOrder(tableName As String, entityFieldID As String, entityID As Integer) As Integer
    Get
      Dim rst As clsRecordset
      Dim sql As String = String.Concat("SELECT MAX(SortOrder) AS MaxSortOrder FROM ", tableName, " WHERE ", entityFieldID, " = ", entityID)
      rst = OpenReadOnly(sql)
      ' MAX over no rows is NULL, so an entity with no rows yet yields 0.
      GetMaxSortOrder = If(rst.NullableIntegerField("MaxSortOrder"), 0)
    End Get
  End Property

  ''' <summary>Return true if the supplied funder id is one of those currently in the <see cref="Funder"/> enumeration.
  ''' <param name="funderID">Funder ID to validate.</param><returns></returns></summary>
  Public Function ValidFunder(funderID As Integer) As Boolean
    ' Only declared members of Funder pass; any other integer, including 0 unless declared, is
    ' rejected.
    Return System.Enum.IsDefined(GetType(Funder), funderID)
  End Function

  Public Function GetFunderClassFromClassID(classID As Integer) As FunderClass?
    Dim classIdRst As clsRecordset
    classIdRst = OpenReadOnly("SELECT FundingClassID FROM Class WHERE ClassID = " & classID)
    If Not classIdRst.EOF() Then
      Dim fundingClassID As Integer? = classIdRst.NullableIntegerField("FundingClassID")
      ' A null FundingClassID returns Nothing instead of the zero-valued FunderClass member. A
      ' missing class also returns Nothing.
      If fundingClassID.HasValue() Then
        Return CType(classIdRst.IntegerField("FundingClassID"), FunderClass)
      End If
    End If
    Return Nothing
  End Function

  Public Function GetFundMLComplianceCode(complianceType As Compliance) As String
    Select Case complianceType
      Case Compliance.Retail : Return "R"
      Case Compliance.Wholesale : Return "W"
      Case Else
        ' Unknown and any other value map to "U".
        Return "U"
    End Select
  End Function

  Public Function GetInsuredNameFromInvoiceID(invoiceID As Integer) As String
    Dim rs As clsRecordset = OpenReadOnly("SELECT InsuredName FROM Invoice WHERE Invoice.InvoiceID = " & invoiceID)
    GetInsuredNameFromInvoiceID = rs("InsuredName")
  End Function

  ''' <summary>
  ''' Searches invoices on every policy sharing this policy's PolicyHistoryID. TOP 1 with InvoiceID
  ''' DESC picks the newest invoice that has a non-empty loan number for this client and funder.
  ''' </summary>
  Public Function GetCurrentFunderLoanNumberFromPolicyID(funderCode As String, policyID As Integer, clientID As Integer) As String
    'Not yet able to select this from the latest policy history (due to some other refactor), risk is that simultaneous transactions could generate an invoice that wasn't in scope
    Dim sql As String = "SELECT TOP 1 FundMLInvoiceStatus.LoanNumber FROM " &
      "(FundMLInvoiceStatus INNER JOIN Invoice ON Invoice.InvoiceID = FundMLInvoiceStatus.InvoiceID) " &
      "WHERE Invoice.PolicyID IN (SELECT PolicyID FROM Policy WHERE PolicyHistoryID = " &
      "(SELECT PolicyHistoryID FROM Policy WHERE PolicyID = " & policyID & ")) " &
      "AND FundMLInvoiceStatus.ClientID = " & clientID &
      " AND FundMLInvoiceStatus.FunderCode = " & SQLQuote(funderCode) &
      " AND FundMLInvoiceStatus.LoanNumber <> '' ORDER BY FundMLInvoiceStatus.InvoiceID DESC"
    Dim rs As clsRecordset = OpenReadOnly(sql)
    If rs.EOF Then
      Return String.Empty
    Else
      Return rs("LoanNumber")    ' Default = RecordsetFieldType.String
    End If
  End Function

  Public Function GetReinstatedInvoiceCategory(invoice As clsInvoice) As strInvoiceCategory
    ' The argument is the cancelling invoice. The invoice being reinstated is the one whose
    ' CancelledBy holds its ID.
    Dim reinstatedInvoiceID As Integer? = GetInvoiceIDFromCancelledBy(invoice.InvoiceID)
    If Not reinstatedInvoiceID.HasValue() Then
      Throw New clsError("Cannot locate the invoice to be re-instated.")
    End If
    Return GetInvoiceCategoryFromInvoiceID(reinstatedInvoiceID.Value)
  End Function

  Public Function GetInvoiceIDFromCancelledBy(cancelledBy As Integer) As Integer?
    ' If several invoices share the same CancelledBy, the first row returned is used.
    Dim rs As clsRecordset = OpenReadOnly("SELECT InvoiceID FROM Invoice WHERE CancelledBy = " & cancelledBy)
    If rs.EOF Then
      Return Nothing
    Else
      Return rs.IntegerField("InvoiceID")
    End If
  End Function

  Public Function GetInvoiceCategoryFromInvoiceID(invoiceID As Integer) As strInvoiceCategory
    Dim rst As clsRecordset
    rst = OpenReadOnly("SELECT InvCategID FROM Invoice WHERE InvoiceID = " & invoiceID)
    If rst.EOF Then
      ' A missing invoice yields NotApplicable instead of an error.
      Return strInvoiceCategory.NotApplicable()
    Else
      Return rst.InvoiceCategoryField("InvCategID")
    End If
  End Function

End Module
