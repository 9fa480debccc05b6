''' <summary>
''' Tests the funding validation service call against a ledger seeded by the Funding script. Each
''' test builds the ledger with NewLedger, can add or remove rows with Execute, and then calls Fund,
''' which sends one ValidateFunding request. The XML answer is checked through Text, XPath lookups
''' and Policies. Saved FundMLInvoice rows are read back with Query on the returned ledger name.
''' Some failures come back as a Message element in the answer, and others are thrown as clsError.
''' </summary>
Public Class FundingTests

    ''' <summary>
    ''' Ledger 01 registered for MacquariePacific (broker code BRK6), user web/secret, client 1234 with
    ''' two contacts (the stored primary is the second), an account manager, $20 unallocated cash,
    ''' and two invoices on one policy: INV1 (new business) over two underwriters, INV2
    ''' (endorsement) over one.
    ''' </summary>
    Private Const Funding As String =
        "INSERT INTO Registration (OPG, BankType, Funders) VALUES (1, 0, '6,8');" &
        "INSERT INTO FundMLFunder (FundMLFunderID, BrokerCode) VALUES (6, 'BRK6'), (8, '');" &
        "INSERT INTO SystemOption (OptionName, OptionValue) VALUES ('LEDGERNUMBER', '1'), ('VERSNO', '4'), ('VERSBUILD', '12'), ('BROKERNAME', 'Demo Brokers'), ('DEFTBILLERCODE', '829');" &
        "INSERT INTO wb_User (UserID, UserCode, Password, SecurityLevelID) VALUES (1, 'web', '49322F26DDDA9F39F5C895C4D294AFEB', 5);" &
        "INSERT INTO AccountManager (AccountManagerID, Code, Abbrev, Telephone, Email) VALUES (3, 'AM1', 'Alice Manager', '02 9999 0000', 'alice@example.com');" &
        "INSERT INTO Client (ClientID, ExternalClientID, AccountManagerID, Code, Name, RegisteredName, ABN, Address1, City, State, Postcode, FSRAType, PrimaryContactID, UnallocatedCash) " &
        "VALUES (7, 1234, 3, 'ACME', 'Acme Pty Ltd', 'Acme Trading', '22 222 222 222', '1 Main St', 'Sydney', 'NSW', '2000', 1, 12, 20);" &
        "INSERT INTO ClientContact (ClientContactID, ClientID, FirstName, LastName, Email, SortOrder) VALUES (11, 7, 'Fay', 'First', 'fay@example.com', 1), (12, 7, 'Pat', 'Primary', 'pat@example.com', 2);" &
        "INSERT INTO Underwriter (UnderwriterID, Code, Name, ABN, AccountType) VALUES (1, 'UW1', 'First Underwriter', '11 111 111 111', 'N'), (2, 'UW2', 'Second Underwriter', '33 333 333 333', 'N');" &
        "INSERT INTO Class (ClassID, FundingClassID) VALUES (1, 27);" &
        "INSERT INTO Policy (PolicyID, PolicyHistoryID, ClassID, UnderwriterID, FSRAType) VALUES (1, 1, 1, 1, 1);" &
        "INSERT INTO Risk (RiskID, ClientID, SectionID, UnderwriterID, PolicyNumber) VALUES (1, 7, 1, 1, 'POL-1'), (2, 7, 2, 2, 'POL-2');" &
        "INSERT INTO Invoice (InvoiceID, PolicyID, InvoiceNumber, InvCategID, InceptionDate, ExpiryDate, InsuredName) VALUES (1, 1, 'INV1', 2, '2026-01-01', '2027-01-01', 'Acme'), (2, 1, 'INV2', 21, '2026-06-01', '2027-01-01', 'Acme');" &
        "INSERT INTO RiskTran (RiskTranID, InvoiceID, RiskID, ClientBalance, InvoiceReference) VALUES (1, 1, 1, 110, 'R1'), (2, 1, 2, 40, 'R1'), (3, 2, 1, 55.5, 'R2')"

    ''' <summary>
    ''' The defaults match the seeded user, broker name and a funder registered with a broker code,
    ''' so a test passes only the argument it is about. Each call makes a new service object, so
    ''' repeated calls share nothing but the ledger.
    ''' </summary>
    Private Shared Function Fund(invoiceReference As String, Optional funder As String = "MacquariePacific", Optional password As String = "secret", Optional clientReference As String = "011234X") As XmlDocument
        Return New EvveLioWebService().ValidateFunding("web", password, "Demo Brokers", clientReference, invoiceReference, funder)
    End Function

    ''' <summary>
    ''' The nodes come back in document order, and the tests compare them position by position with
    ''' expected arrays.
    ''' </summary>
    Private Shared Function Policies(answer As XmlDocument) As List(Of XmlNode)
        Return answer.SelectNodes("//Policies/Policy").Cast(Of XmlNode).ToList()
    End Function

    <Fact>
    Public Sub AnInvoiceIsFundedPerUnderwriterAndSavedAsFundMLInvoices()
        ' The ledger name is kept only for the Query and Execute calls that follow.
        Dim ledger As String = NewLedger(Funding)
        Dim answer As XmlDocument = Fund("INV1")
        Assert.Equal("BRK6", Text(answer, "PremiumFundingBrokerCode"))
        Assert.Equal("Acme Pty Ltd", answer.SelectSingleNode("//Client/Name").InnerText)
        Assert.Equal("Pat Primary", answer.SelectSingleNode("//Client/Contact/Name").InnerText)
        Assert.Equal("Alice Manager", answer.SelectSingleNode("//Client/AccountManager/Name").InnerText)
        Dim policy As List(Of XmlNode) = Policies(answer)
        Assert.Equal({"POL-1", "POL-2"}, policy.Select(Function(p) p("PolicyNumber").InnerText))
        ' Amounts are written with two decimals: a ClientBalance of 110 reads back as "110.00".
        Assert.Equal({"110.00", "40.00"}, policy.Select(Function(p) p("Amount").InnerText))
        Assert.Equal({"UW1", "UW2"}, policy.Select(Function(p) p("Underwriter")("BrokerID").InnerText))
        Assert.All(policy, Sub(p) Assert.Equal("NewBusiness", p("TransactionType").InnerText))
        Assert.All(policy, Sub(p) Assert.Equal("MV", p("Class").InnerText))
        ' 150.00 is 110 + 40, the two RiskTran rows of invoice 1, one for each underwriter.
        Assert.Equal("150.00", Text(answer, "BalanceOutstanding"))
        Assert.Equal("True", Text(answer, "InvoiceValid"))

        Dim saved As DataTable = Query(ledger, "SELECT UnderwriterID, UniqueID FROM FundMLInvoice WHERE InvoiceID = 1 ORDER BY UnderwriterID")
        ' Ordering the saved rows by UnderwriterID lines them up with the policies, whose BrokerID
        ' must equal the stored UniqueID.
        Assert.Equal(policy.Select(Function(p) p("BrokerID").InnerText), saved.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("UniqueID"))))
        ' A second request reuses the saved UniqueIDs.
        Assert.Equal(policy.Select(Function(p) p("BrokerID").InnerText), Policies(Fund("INV1")).Select(Function(p) p("BrokerID").InnerText))
        ' Two requests still leave only two rows, so the second request did not insert new ones.
        Assert.Equal(2, Query(ledger, "SELECT UniqueID FROM FundMLInvoice").Rows.Count)
    End Sub

    <Fact>
    Public Sub BalanceOutstandingFundsEveryInvoiceLessUnallocatedCash()
        NewLedger(Funding)
        ' This reference asks for every invoice of the client instead of a single invoice number.
        Dim policy As List(Of XmlNode) = Policies(Fund("BalanceOutstanding"))
        Assert.Equal({"Sundry", "INV1", "INV1", "INV2"}, policy.Select(Function(p) p("InvoiceNumber").InnerText))
        ' The client's unallocated cash of 20 comes first, as a Sundry line of -20.00.
        Assert.Equal({"-20.00", "110.00", "40.00", "55.50"}, policy.Select(Function(p) p("Amount").InnerText))
        Assert.Equal("Endorsement", policy(3)("TransactionType").InnerText)
        ' 185.50 is -20 + 110 + 40 + 55.5, the Sundry line plus all three RiskTran rows.
        Assert.Equal("185.50", Text(Fund("BalanceOutstanding"), "BalanceOutstanding"))
    End Sub

    <Fact>
    Public Sub TheTransactionTypeAndAmountFollowTheInvoiceCategory()
        Dim ledger As String = NewLedger(Funding)
        ' These three invoices have categories 22, 9 and 29, each with one RiskTran row on risk 1.
        Execute(ledger, "INSERT INTO Invoice (InvoiceID, PolicyID, InvoiceNumber, InvCategID, InceptionDate, ExpiryDate) VALUES (3, 1, 'Q3', 22, '2026-01-01', '2027-01-01'), (4, 1, 'C4', 9, '2026-01-01', '2027-01-01'), (5, 1, 'R5', 29, '2026-01-01', '2027-01-01');" &
                "INSERT INTO RiskTran (RiskTranID, InvoiceID, RiskID, ClientBalance, Base, BaseTax, Stamp, Admin, AdminTax) VALUES (4, 3, 1, 0, 100, 10, 5, 20, 2), (5, 4, 1, -30, 0, 0, 0, 0, 0), (6, 5, 1, 1, 0, 0, 0, 0, 0)")
        Dim quote As XmlNode = Policies(Fund("Q3")).Single()
        Assert.Equal("Quote", quote("TransactionType").InnerText)
        ' The quote's ClientBalance is 0, yet the amount is 137.00, which is 100 + 10 + 5 + 20 + 2
        ' from Base, BaseTax, Stamp, Admin and AdminTax.
        Assert.Equal("137.00", quote("Amount").InnerText)
        Assert.Equal("Cancellation", Policies(Fund("C4")).Single()("TransactionType").InnerText)
        ' This case is thrown as clsError, unlike the failures below, which are returned in the
        ' answer.
        Dim refused As clsError = Assert.Throws(Of clsError)(Function() Fund("R5"))
        Assert.Equal("Reference only cannot be funded.", refused.Message)
    End Sub

    <Fact>
    Public Sub AClientWithoutContactsHasAnEmptyContact()
        Dim ledger As String = NewLedger(Funding)
        ' The client keeps a stored primary contact ID even though no contact rows remain.
        Execute(ledger, "DELETE FROM ClientContact")
        Dim contact As XmlNode = Fund("INV1").SelectSingleNode("//Client/Contact")
        ' The Contact element is still written, with empty Name and Email.
        Assert.Equal("", contact("Name").InnerText)
        Assert.Equal("", contact("Email").InnerText)
    End Sub

    <Fact>
    Public Sub RequestsThatCannotBeFundedAnswerAnError()
        NewLedger(Funding)
        ' The seed registers funders 6 and 8 and gives funder 8 an empty broker code. The answer
        ' carries the message in a Message element instead of throwing.
        Assert.Equal("Ledger is not registered for Funder: Hunter", Text(Fund("INV1", "Hunter"), "Message"))
        Assert.Equal("Funder broker code has not been set in Ledger for Funder: Attvest", Text(Fund("INV1", "Attvest"), "Message"))
        ' Only the password differs from the defaults, so the login check fails on its own.
        Assert.Equal("Invalid LoginID and Password combination supplied", Text(Fund("INV1", password:="wrong"), "Message"))
    End Sub

End Class
