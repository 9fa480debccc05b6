Imports System.Data.SqlClient

''' <summary>
''' Each test builds a fresh ledger from a Registration row plus the Payments rows, and the
''' Registration BankType of 0 or 2 decides whether a biller reference is answered. Client 7 has
''' ExternalClientID 1234, and its RiskTran balances of 110 and 55.5 are the amounts checked on
''' their own and as the 165.50 total.
''' </summary>
Public Class PaymentTests

    ''' <summary>Ledger 01 with user web/secret (MD5), client 1234 with two invoices on one risk.</summary>
    Friend Const Payments As String =
        "INSERT INTO SystemOption (OptionName, OptionValue) VALUES ('LEDGERNUMBER', '1');" &
        "INSERT INTO wb_User (UserID, UserCode, Password, SecurityLevelID) VALUES (1, 'web', '49322F26DDDA9F39F5C895C4D294AFEB', 5);" &
        "INSERT INTO Client (ClientID, ExternalClientID, Code, Name, UnallocatedCash) VALUES (7, 1234, 'ACME', 'Acme Pty Ltd', 0);" &
        "INSERT INTO Underwriter (UnderwriterID, Code, Name, ABN, AccountType) VALUES (1, 'UW1', 'First Underwriter', '11 111 111 111', 'N');" &
        "INSERT INTO Risk (RiskID, ClientID, SectionID, UnderwriterID, PolicyNumber) VALUES (1, 7, 1, 1, 'POL-1');" &
        "INSERT INTO Invoice (InvoiceID, PolicyID, InvoiceNumber, InvCategID, InceptionDate, ExpiryDate, InsuredName) VALUES (1, 1, 'INV1', 2, '2026-01-01', '2027-01-01', 'Acme'), (2, 1, 'INV2', 21, '2026-06-01', '2027-01-01', 'Acme');" &
        "INSERT INTO RiskTran (RiskTranID, InvoiceID, RiskID, ClientBalance, InvoiceReference) VALUES (1, 1, 1, 110, '1234568291123415'), (2, 2, 1, 55.5, '1234568291123423')"

    ''' <summary>
    ''' Signs in as web with a fixed broker name, and the optional password lets the failure tests
    ''' send a wrong one while every other call uses the fixture's login.
    ''' </summary>
    Private Shared Function Validate(clientReference As String, invoiceReference As String, Optional password As String = "secret") As XmlDocument
        Return New EvveLioWebService().ValidatePayment("web", password, "Demo Brokers", clientReference, invoiceReference)
    End Function

    <Fact>
    Public Sub AnInvoiceOfAClientIsValidWithItsOwnBalance()
        NewLedger("INSERT INTO Registration (OPG, BankType) VALUES (1, 0)", Payments)
        ' The reference is ledger 01, external client 1234 and a trailing letter; it is sent in
        ' lower case, and the next assertions expect it echoed upper-cased.
        Dim answer As XmlDocument = Validate("011234x", "INV1")
        Assert.Equal("OnlinePaymentResponse", answer.DocumentElement.Name)
        Assert.Equal("011234X", Text(answer, "ClientReference"))
        Assert.Equal("True", Text(answer, "ClientValid"))
        Assert.Equal("True", Text(answer, "InvoiceValid"))
        ' For a named invoice the balance is that invoice's own ClientBalance of 110, formatted to
        ' two decimals.
        Assert.Equal("110.00", Text(answer, "BalanceOutstanding"))
        Assert.Equal("", Text(answer, "BillerReference"))
        ' A name that merely contains a device name such as CON is valid input.
        Assert.Equal("True", Text(New EvveLioWebService().ValidatePayment("web", "secret", "Contoso Consulting", "011234X", "INV1"), "InvoiceValid"))
    End Sub

    <Fact>
    Public Sub BalanceOutstandingSumsAllInvoicesAndGivesTheDeftBillerReference()
        NewLedger("INSERT INTO Registration (OPG, BankType) VALUES (1, 2)", Payments)
        ' The word BalanceOutstanding in place of an invoice number asks for every invoice of the
        ' client, so InvoiceValid reads All and the balance is 110 + 55.5 = 165.50.
        Dim all As XmlDocument = Validate("011234X", "BalanceOutstanding")
        Assert.Equal("All", Text(all, "InvoiceValid"))
        Assert.Equal("165.50", Text(all, "BalanceOutstanding"))
        Assert.Equal("82911234", Text(all, "BillerReference"))
        ' On a DEFT ledger an invoice's BillerReference is taken from its RiskTran.InvoiceReference.
        Assert.Equal("829112342", Text(Validate("011234X", "INV2"), "BillerReference"))
    End Sub

    <Fact>
    Public Sub AnUnknownInvoiceOrClientIsNotValid()
        NewLedger("INSERT INTO Registration (OPG, BankType) VALUES (1, 0)", Payments)
        ' A missing invoice number is answered with InvoiceValid False, not with an error message.
        Assert.Equal("False", Text(Validate("011234X", "INV9"), "InvoiceValid"))
        ' External client 9999 does not exist, so ClientValid is False and the balance falls back
        ' to 0.00.
        Dim unknown As XmlDocument = Validate("019999X", "INV1")
        Assert.Equal("False", Text(unknown, "ClientValid"))
        Assert.Equal("0.00", Text(unknown, "BalanceOutstanding"))
    End Sub

    <Fact>
    Public Sub APbkdf2UserSignsInWithTheHashedPassword()
        Dim salt As Byte() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16}
        Dim ledger As String = NewLedger("INSERT INTO Registration (OPG, BankType) VALUES (1, 0)", Payments)
        ' The stored hash is PBKDF2 over the user code, password and security level run together
        ' ('hashed' + 'pass' + '3'), with 100000 iterations, 32 bytes and this salt, so signing in
        ' with 'pass' works only if the service rebuilds that same string.
        Execute(ledger, "INSERT INTO wb_User (UserID, UserCode, PasswordHash, Salt, SecurityLevelID) VALUES (2, 'hashed', @hash, @salt, 3)",
                New SqlParameter("@hash", New Security.Cryptography.Rfc2898DeriveBytes("hashedpass3", salt, 100000).GetBytes(32)), New SqlParameter("@salt", salt))
        Dim service As New EvveLioWebService()
        Assert.Equal("True", Text(service.ValidatePayment("hashed", "pass", "Demo", "011234X", "INV1"), "ClientValid"))
        Assert.Equal("Invalid LoginID and Password combination supplied", Text(service.ValidatePayment("hashed", "wrong", "Demo", "011234X", "INV1"), "Message"))
    End Sub

    <Fact>
    Public Sub RequestsThatCannotBeValidatedAnswerAnError()
        Dim ledger As String = NewLedger("INSERT INTO Registration (OPG, BankType) VALUES (1, 0)", Payments)
        ' These checks share one ledger that is changed step by step, so each later message
        ' depends on the updates made before it.
        Assert.Equal("Invalid LoginID and Password combination supplied", Text(Validate("011234X", "INV1", "wrong"), "Message"))
        Assert.Equal("Invalid client reference", Text(Validate("011234", "INV1"), "Message"))
        ' The leading 99 names a ledger other than the LEDGERNUMBER 1 that the fixture sets.
        Assert.Equal("Invalid LedgerID supplied", Text(Validate("991234X", "INV1"), "Message"))
        ' An invoice reference holding a quote and dashes is refused with Invalid input variables.
        Assert.Equal("Invalid input variables", Text(Validate("011234X", "INV1'--"), "Message"))
        Execute(ledger, "UPDATE SystemOption SET OptionValue = '2' WHERE OptionName = 'LEDGERNUMBER'")
        Assert.Equal("Invalid LedgerID supplied", Text(Validate("011234X", "INV1"), "Message"))
        Execute(ledger, "UPDATE Registration SET OPG = 0")
        ' LEDGERNUMBER is still 2 here, so getting the OPG message shows that the registration
        ' check is reached before the ledger-number check.
        Assert.Equal("Ledger is not registered for OPG", Text(Validate("011234X", "INV1"), "Message"))
    End Sub

End Class
