Option Explicit On
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.IO
Imports System.Web.Services.WebService
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Exposes three validation entry points (payment, funding, SmartOffice client) and three
''' pass-through methods as ASMX web methods. Each validating method first resolves a ledger from
''' the caller's input, opens that ledger's database, checks registration and credentials, then
''' builds an XML reply. Every rejection returns early with an error document, so later steps can
''' assume the earlier checks passed.
''' </summary>
<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
Public Class EvveLioWebService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Per-request state: the validating web methods fill these fields once every check has passed,
    ''' and the response builders read them afterwards, so the builders must only be called after
    ''' that assignment block.
    ''' </summary>
    Dim mCompanyName As String
    Dim mClientReference As String
    Dim mExternalClientID As String
    Dim mInvoiceReference As String
    Dim mIsRegisteredForDEFT As Boolean
    ''' <summary>
    ''' The first two characters of the client reference, used both to find the data source file and
    ''' to compare with the ledger ID stored in the opened database.
    ''' </summary>
    Dim mLedgerID As String

    ''' <summary>
    ''' Set only by ValidateFunding: the parsed funder enum value and its broker code, read later
    ''' when the funding XML is built.
    ''' </summary>
    Dim mFunderBrokerCode As String
    Dim mFunderID As Integer
    ''' <summary>
    ''' Running total of the Amount values written into a funding reply; reset to zero before the
    ''' policies are built and overwritten with their sum afterwards.
    ''' </summary>
    Dim mClientBalance As Decimal

#Region "Webservice Version"
    <WebMethod()>
    Public Function EvvelioWebServiceVersion() As XmlDocument
        ' Builds a one-element reply, <EvveLio><WebServiceVersion>…</WebServiceVersion></EvveLio>,
        ' without touching any ledger database.
        Dim x As New clsXmlDocument
        With x
            With .NewElement("EvveLio")
                .NewTextElement("WebServiceVersion", WebServiceVersion, , , True)
            End With
        End With

        Return x.Document
    End Function
#End Region
#Region "Online Payment"
    '+++VERSION 2+++
    ' Payment Validation
    ' =====================================
    ' Parameter     Type                     Provider         Supplied
    ' LoginID       String(50)                    E           Mandatory
    ' Password      String(50)                    E           Mandatory
    ' CompanyName   String(40)                    E           Mandatory
    ' ClientRef     String(40)                    E           Mandatory
    ' InvoiceRef    Integer                       E           Mandatory (*)
    '
    ' (*) Use InvoiceReference = "BalanceOutstanding" to validate
    '     total balance for client reference
    ' =====================================
    ' Returns XML response:
    '
    '   <OnlinePaymentResponse>
    '     <CompanyName />
    '     <ClientReference />    only if ClientValid=TRUE
    '     <InvoiceReference />   only if InvoiceValid=TRUE
    '     <BillerReference />	only if client/invoice valid
    '     <ClientValid />        TRUE/FALSE
    '     <InvoiceValid />       TRUE/FALSE/ALL
    '     <BalanceOutstanding />	only if client valid & InvoiceReference = "BalanceOutstanding"
    '   </OnlinePaymentResponse>
    '
    '   Notes:
    '     InvoiceValid = ALL if InvoiceReference = "BalanceOutstanding"
    '     Payment is Valid if ClientValid=TRUE and InvoiceValid=TRUE
    ' =====================================
    <WebMethod()>
    Public Function ValidatePayment(LoginID As String, Password As String, CompanyName As String, ClientReference As String, InvoiceReference As String) As XmlDocument
        ' The checks below run in a fixed order: input filtering, ledger lookup, connection, OPG
        ' registration, ledger ID match, credentials, then the X rule. The database-backed checks
        ' only work once ConnectToDatabase has succeeded.
        Dim dsn As String

        ' check input parameters for invalid inputs
        If Not ValidInputStrings(LoginID:=LoginID, Password:=Password, CompanyName:=CompanyName, ClientReference:=ClientReference, InvoiceReference:=InvoiceReference) Then
            ' Rejects the whole call if any one parameter contains a blocked sequence or is a
            ' blocked device name.
            Return ErrorMessage("Invalid input variables")
        End If

        ' check if going to open a valid Evvelio Company, else return ErrorMessage
        mLedgerID = Left(ClientReference, 2)

        ' 1. get the data source name that corresponds to mLedgerID
        dsn = GetDSN(LedgerID:=mLedgerID)
        ' 2. ensure that dsn is not blank
        If Len(dsn) <= 0 Then
            ' GetDSN returns an empty string when no .dsn file in the ledgers folder matches the
            ' two-character prefix.
            Return ErrorMessage("Invalid LedgerID supplied")
        End If

        ' 3. open the database
        Try
            ConnectToDatabase(dsn)
        Catch ex As Exception
            ' Any failure while connecting is reported as a missing ledger; the exception detail
            ' is not returned.
            Return ErrorMessage("Ledger not found")
        End Try

        ' a. check if Ledger is Registered for Online Payment
        If Not RegisteredForOPG() Then
            Return ErrorMessage("Ledger is not registered for OPG")
        End If

        ' c. make sure database's LedgerID matches LedgerID from client reference
        If GetDatabaseLedgerID <> mLedgerID Then
            ' Guards against a .dsn file whose prefix matches but which opens a database belonging
            ' to a different ledger.
            Return ErrorMessage("Invalid LedgerID supplied")
        End If

        ' d. verify the login and password are authenticated
        If Not UserValid(LoginID, Password) Then
            Return ErrorMessage("Invalid LoginID and Password combination supplied")
        End If

        ' check if ClientRef is missing "X"
        If MissingClientRefX(ClientReference.ToUpper) Then
            ' The upper-cased reference must contain an X somewhere, including in the two ledger
            ' characters; for example "AB1234" is rejected.
            Return ErrorMessage("Invalid client reference")
        End If

        mCompanyName = CompanyName
        mClientReference = ClientReference.ToUpper ' uppercase client reference
        ' Mid$ from position 3 drops the ledger prefix: "AB1234X" gives "1234X". The response
        ' builder splits this again at the first X.
        mExternalClientID = Mid$(mClientReference, 3)
        mInvoiceReference = InvoiceReference
        ' IsRegisteredForDEFT is read here, after the connection is open, and cached for the
        ' response builder.
        mIsRegisteredForDEFT = IsRegisteredForDEFT

        Return OnlinePaymentResponseXML()
    End Function
#End Region
#Region "Online Funding"
    ' Pseudo Code
    ' ------------------------------------------------------
    ' input strings validation
    '   check there aren't dangerous chars: ";, --, /*, *\ "
    ' determine the LedgerID prefix from the client reference
    '   import data from the corresponding DSN
    ' check the ledger is registered for the chosen funder
    '   if not return Error message
    '       <OnlineFundingResponse>
    '         <ErrorMessage />
    '       </OnlineFundingResponse>
    ' get the funder broker code from the chosen funder code in the ledger
    '   if not return Error message
    '       <OnlineFundingResponse>
    '         <ErrorMessage />
    '       </OnlineFundingResponse>
    ' check the login & password are authenticated against the ledger users
    '   if not return Error message
    '       <OnlineFundingResponse>
    '         <ErrorMessage />
    '       </OnlineFundingResponse>
    ' check the clientref is not missing X
    '   if missing return Error message
    '       <OnlineFundingResponse>
    '         <ErrorMessage />
    '       </OnlineFundingResponse>
    ' ------------------------------------------------------
    ' Funding Validation
    ' =====================================
    ' Parameter     Type                     Provider/User
    ' LoginID       String(50)                    E
    ' Password      String(50)                    E
    ' CompanyName   String(40)                    E
    ' ClientRef     String(40)                    E
    ' InvoiceRef    Integer                       E         (*)
    ' Funder        String(5)                     U
    '
    ' (*) Use InvoiceReference = "BalanceOutstanding" to validate
    '     total balance for client reference
    '
    ' (1) chosen funder must be registered in the ledger
    ' (2) funder broker code must be set in the ledger register
    ' =====================================
    <WebMethod()>
    Public Function ValidateFunding(LoginID As String, Password As String, CompanyName As String, ClientReference As String, InvoiceReference As String, Funder As String) As XmlDocument
        ' Runs the same gate as ValidatePayment, but checks funder registration and the broker
        ' code before the ledger ID and credentials. The funder check therefore runs before the
        ' caller is authenticated.
        Dim dsn As String

        ' check input parameters for invalid inputs
        If Not ValidInputStrings(LoginID:=LoginID, Password:=Password, CompanyName:=CompanyName, ClientReference:=ClientReference, InvoiceReference:=InvoiceReference, Funder:=Funder) Then
            Return ErrorMessage("Invalid input variables")
        End If
        ' check if going to open a valid Evvelio Company, else return ErrorMessage
        mLedgerID = Left(ClientReference, 2)

        ' 1. get the data source name that corresponds to mLedgerID
        dsn = GetDSN(LedgerID:=mLedgerID)
        ' 2. ensure that dsn is not blank
        If Len(dsn) <= 0 Then
            Return ErrorMessage("Invalid LedgerID supplied")
        End If

        ' 3. open the database
        Try
            ConnectToDatabase(dsn)
        Catch ex As Exception
            Return ErrorMessage("Ledger not found")
        End Try

        ' a. check if Ledger is Registered for this Funder otherwise return an Error
        If Not RegisteredForFunder(Funder:=Funder) Then
            Return ErrorMessage("Ledger is not registered for Funder: " & Funder)
        End If

        ' c. check if Ledger funder broker code has been set otherwise return an Error
        mFunderID = [Enum].Parse(GetType(Funder), Funder)
        mFunderBrokerCode = GetFunderBrokerCodeFromID(mFunderID)
        ' A registered funder with no broker code is still rejected, because the reply's
        ' PremiumFundingBrokerCode element would be empty.
        If String.IsNullOrEmpty(mFunderBrokerCode) Then
            Return ErrorMessage("Funder broker code has not been set in Ledger for Funder: " & Funder)
        End If

        ' d. make sure database's LedgerID matches LedgerID from client reference
        If GetDatabaseLedgerID <> mLedgerID Then
            Return ErrorMessage("Invalid LedgerID supplied")
        End If

        ' e. verify the login and password are authenticated
        If Not UserValid(LoginID, Password) Then
            Return ErrorMessage("Invalid LoginID and Password combination supplied")
        End If

        ' check if ClientRef is missing "X"
        If MissingClientRefX(ClientReference.ToUpper) Then
            Return ErrorMessage("Invalid client reference")
        End If

        mCompanyName = CompanyName
        mClientReference = ClientReference.ToUpper ' uppercase client reference
        mExternalClientID = Mid$(mClientReference, 3)
        mInvoiceReference = InvoiceReference
        mIsRegisteredForDEFT = IsRegisteredForDEFT

        ' The funding reply also reads mFunderID and mFunderBrokerCode, which only this method
        ' sets.
        Return OnlineFundingResponseXML()
    End Function
#End Region
#Region "Smart Office Client"
    <WebMethod()>
    Public Function SmartOfficeClient(xml As XmlDocument) As XmlDocument
        Dim dsn As String
        ' Copies the incoming document's inner XML into the project's wrapper type so
        ' clsSmartOfficeClient can parse the request fields from it.
        Dim XMLDoc As clsXmlDocument = clsXmlDocument.FromText(xml.InnerXml)
        Dim officeClient As New clsSmartOfficeClient(XMLDoc)

        ' 1. get the data source name that corresponds to mLedgerID
        dsn = GetDSN(LedgerID:=officeClient.SingleClient.OfficeID, SmartOffice:=True)
        ' 2. ensure that dsn is not blank
        If String.IsNullOrEmpty(dsn) Then
            Return SmartOfficeValidationErrorMessage(True)
        End If

        ' 3. open the database
        Try
            ConnectToDatabase(dsn)
        Catch ex As Exception
            Return SmartOfficeValidationErrorMessage(False)
        End Try

        ' A second connectivity check after ConnectToDatabase; both failure paths return the same
        ' error form.
        If Not CanConnectToServer() Then
            Return SmartOfficeValidationErrorMessage(False)
        Else
            ' Fresh option objects are stored in globals once the connection is confirmed, before
            ' the registration, vendor and user checks and the client processing that follow.
            gSystemOptions = New clsSystemOptions
            gWBSmartOfficeOptions = New clsWBSmartOfficeOptions

            'Check if registered for module
            If Not RegisteredForSmartOffice() Then
                Return SmartOfficeValidationErrorMessage("Ledger is not registered for SmartOffice.")
            End If

            'Check vendor ID is valid
            If Not VendorValid(officeClient.VendorUniqueID.Trim) Then
                Return SmartOfficeValidationErrorMessage("Invalid VendorID")
            End If

            'Check username and password
            If Not UserValid(officeClient.Username, officeClient.UserPassword, True) Then
                Return SmartOfficeValidationErrorMessage("Invalid LoginID and Password combination supplied")
            End If

            Select Case officeClient.ActionCode
                ' Only these four action codes reach ProcessClient; any other value gets an error
                ' reply even after every earlier check has passed.
                Case "AddClient", "UpdateClient", "BatchUpdateClient", "BatchInsertClient"
                    Return officeClient.ProcessClient
                Case Else
                    Return SmartOfficeValidationErrorMessage("Action code is not supported")
            End Select
        End If
    End Function
#End Region

#Region "Utilities"
    ''' <summary>
    ''' Runs every supplied string through HasRejectedCharacter and stops at the first hit. Funder
    ''' is skipped when empty, so the payment call, which passes no funder, is unaffected.
    ''' </summary>
    Private Function ValidInputStrings(LoginID As String, Password As String, CompanyName As String, ClientReference As String, InvoiceReference As String, Optional Funder As String = "") As Boolean
        If HasRejectedCharacter(Text:=LoginID) Then Return False
        If HasRejectedCharacter(Text:=Password) Then Return False
        If HasRejectedCharacter(Text:=CompanyName) Then Return False
        If HasRejectedCharacter(Text:=ClientReference) Then Return False
        If HasRejectedCharacter(Text:=InvoiceReference) Then Return False
        If Not String.IsNullOrEmpty(Funder) Then
            If HasRejectedCharacter(Text:=Funder) Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Substring checks come first: some are case-sensitive as written, and the xp_, sp_executesql
    ''' and %EXEC forms are case-insensitive through ToLower or ToUpper. The equality checks that
    ''' follow only match when the whole value, in any case, is one of the listed names.
    ''' </summary>
    Private Function HasRejectedCharacter(Text As String) As Boolean
        If HasString(Text, ";") Then Return True
        If HasString(Text, "'") Then Return True
        If HasString(Text, "--") Then Return True
        If HasString(Text, "/*") Then Return True
        If HasString(Text, "*/") Then Return True
        If HasString(Text.ToLower, "xp_") Then Return True
        If HasString(Text.ToLower, "sp_executesql") Then Return True
        If HasString(Text.ToUpper, "%EXECUTE") Then Return True
        If HasString(Text.ToUpper, "%EXEC") Then Return True
        ' A device name is rejected only as the whole value: names such as "Contoso" pass.
        If Text.ToUpper = "AUX" Then Return True
        If Text.ToUpper = "CLOCK$" Then Return True
        If Text.ToUpper = "COM1" Then Return True
        If Text.ToUpper = "COM2" Then Return True
        If Text.ToUpper = "COM3" Then Return True
        If Text.ToUpper = "COM4" Then Return True
        If Text.ToUpper = "COM5" Then Return True
        If Text.ToUpper = "COM6" Then Return True
        If Text.ToUpper = "COM7" Then Return True
        If Text.ToUpper = "COM8" Then Return True
        If Text.ToUpper = "CON" Then Return True
        If Text.ToUpper = "CONFIG$" Then Return True
        If Text.ToUpper = "LPT1" Then Return True
        If Text.ToUpper = "LPT2" Then Return True
        If Text.ToUpper = "LPT3" Then Return True
        If Text.ToUpper = "LPT4" Then Return True
        If Text.ToUpper = "LPT5" Then Return True
        If Text.ToUpper = "LPT6" Then Return True
        If Text.ToUpper = "LPT7" Then Return True
        If Text.ToUpper = "LPT8" Then Return True
        If Text.ToUpper = "NUL" Then Return True
        If Text.ToUpper = "PRN" Then Return True

        Return False
    End Function

    Private Function HasString(Text As String, FindCharacter As String) As Boolean
        ' InStr returns a 1-based position or 0, so any occurrence, including at the very start,
        ' gives True.
        Return InStr(Text, FindCharacter) > 0
    End Function

    ''' <summary>
    ''' Scans every .dsn file in the ledgers folder and returns the matching file name without its
    ''' extension, or an empty string. The loop does not stop at a match, so if two files match, the
    ''' one enumerated last wins.
    ''' </summary>
    Private Function GetDSN(LedgerID As String, Optional SmartOffice As Boolean = False) As String
        Dim filePath As String
        Dim fileLedgerID As String
        Dim dsn As String = ""

        For Each filePath In Directory.GetFiles(GetLedgersFolder, "*.dsn")
            If SmartOffice = False Then
                ' Ledger mode compares only the first two characters of the file name: "AB
                ' Main.dsn" matches LedgerID "AB" and returns "AB Main".
                fileLedgerID = Microsoft.VisualBasic.Left$(Path.GetFileName(filePath), 2)
            Else
                fileLedgerID = Path.GetFileNameWithoutExtension(filePath)
            End If

            If fileLedgerID = LedgerID Then
                dsn = Path.GetFileNameWithoutExtension(filePath)
            End If
        Next filePath

        Return dsn
    End Function

    ''' <summary>
    ''' Reads the OPG flag from the first Registration row; an empty table counts as not registered,
    ''' and any non-zero integer counts as registered.
    ''' </summary>
    Private Function RegisteredForOPG() As Boolean
        Dim rs As clsRecordset

        rs = OpenReadOnly("SELECT OPG FROM Registration")
        If rs.EOF Then
            Return False
        Else
            Return CBool(rs.IntegerField("OPG"))
        End If
    End Function

    ''' <summary>
    ''' Turns the Registration.Funders list of numeric IDs into enum names and checks whether the
    ''' requested name is among them. For example "1,3" yields the names of enum values 1 and 3,
    ''' skipping any ID that ValidFunder rejects.
    ''' </summary>
    Private Function RegisteredForFunder(funder As String) As Boolean
        Dim rs As clsRecordset
        Dim funders As New HashSet(Of String)
        Dim funderIDs As String()
        Dim funderID As String

        rs = OpenReadOnly("SELECT Funders FROM Registration")
        If rs.EOF Then
            Return False
        Else
            ' A null or empty Funders column leaves the set empty, so every funder name is
            ' rejected.
            If Not String.IsNullOrEmpty(rs("Funders")) Then
                ' now split comma-separated list
                funderIDs = rs("Funders").Split(New Char() {","c})
                For Each funderID In funderIDs
                    If ValidFunder(CInt(funderID)) Then
                        funders.Add([Enum].GetName(GetType(Funder), CInt(funderID)))
                    End If
                Next funderID

            End If

            rs = Nothing

            ' The caller passes an enum name, not a number, which is why the IDs were converted
            ' with Enum.GetName above.
            Return funders.Contains(funder)
        End If
    End Function

    ''' <summary>
    ''' Same pattern as RegisteredForOPG: no Registration row means not registered, and a non-zero
    ''' SmartOffice integer means registered.
    ''' </summary>
    Private Function RegisteredForSmartOffice() As Boolean
        Dim rs As clsRecordset

        rs = OpenReadOnly("SELECT SmartOffice FROM Registration")
        If rs.EOF Then
            Return False
        Else
            Return CBool(rs.IntegerField("SmartOffice"))
        End If
    End Function

    ''' <summary>
    ''' Returns True when the reference has no X at all; callers pass the upper-cased reference so a
    ''' lower-case x also counts.
    ''' </summary>
    Private Function MissingClientRefX(clientRef As String) As Boolean
        Return InStr(clientRef, "X") <= 0
    End Function

    ''' <summary>
    ''' Looks up the user by code and checks the password one of two ways. If a PasswordHash is
    ''' stored, a salted hash is recomputed and compared byte-for-byte. Otherwise the stored
    ''' Password string is compared with GetHash output. Both inputs combine code, password and
    ''' security level, e.g. "abc" + "pw" + 3 gives "abcpw3".
    ''' </summary>
    Private Function UserValid(userCode As String, password As String, Optional isSmartOffice As Boolean = False) As Boolean
        Dim rsUser As clsRecordset
        Dim salt As Byte()
        Dim passwordHash As Byte()

        ' check in table wb_User
        rsUser = OpenReadOnly("SELECT * FROM wb_User WHERE UserCode = " & SQLQuote(userCode))
        ' An unknown user code fails the same way as a wrong password, so the reply does not
        ' reveal which one was wrong.
        If rsUser.EOF Then
            Return False
        Else

            Dim isPasswordValid As Boolean

            passwordHash = rsUser.BytesField("PasswordHash")
            ' The presence of PasswordHash decides the scheme; Salt is only read in that branch.
            If passwordHash IsNot Nothing Then
                salt = rsUser.BytesField("Salt")
                isPasswordValid = passwordHash.SequenceEqual(EncryptPasswordHash(userCode, password, rsUser.IntegerField("SecurityLevelID"), salt))
            Else
                isPasswordValid = (rsUser("Password") = EncryptPassword(userCode, password, rsUser.IntegerField("SecurityLevelID")))
            End If

            ' gUserID is changed only when the password matched and the call came from
            ' SmartOfficeClient; the payment and funding paths leave it untouched.
            If isPasswordValid AndAlso isSmartOffice Then
                gUserID = rsUser.IntegerField("UserID")
            End If

            Return isPasswordValid
        End If
    End Function

    ''' <summary>
    ''' A VendorID of zero in the ledger's SmartOffice options rejects every vendor, even one that
    ''' sends "0".
    ''' </summary>
    Private Function VendorValid(vendorID As String) As Boolean
        Dim options As New clsWBSmartOfficeOptions
        If options.VendorID = 0 Then Return False
        Return options.VendorID = vendorID
    End Function

    Private Function EncryptPassword(username As String, password As String, security As eSecurityLevel) As String
        ' The security level is appended as its integer value, so changing a user's level changes
        ' the expected hash.
        Return GetHash(username & password & CInt(security), HashMethod.MD5, True)
    End Function

    Private Function EncryptPasswordHash(username As String, password As String, security As eSecurityLevel, salt As Byte()) As Byte()
        Return CreatePasswordHash(username & password & CInt(security), salt)
    End Function

    ''' <summary>
    ''' Builds the funding reply from the per-request fields. It resolves the client and the
    ''' invoices (one invoice, or all of the client's for "BalanceOutstanding"), writes broker and
    ''' client details, then the policies. Balance and validity flags are written last.
    ''' </summary>
    Private Function OnlineFundingResponseXML() As XmlDocument
        Dim xml As New clsXmlDocument

        Dim client As clsWBClient
        Dim externalID As Integer
        Dim invoiceID As Integer
        Dim invoices As New List(Of clsInvoice)

        Dim isUnallocatedCash As Boolean
        Dim isClientFound As Boolean
        Dim result As Integer

        ' The X position inside the external ID decides both the numeric ID and the flag: "1234"
        ' gives 1234 with the flag True, "1234X9" gives 1234 with the flag False.
        result = InStr(mExternalClientID, "X")
        isClientFound = (result <= 0)

        gSystemOptions = New clsSystemOptions

        ' Cleared before FundMLInsertPolicies adds its amounts, so a previous value cannot leak
        ' into this reply.
        mClientBalance = 0

        If Not isClientFound Then
            ' Left takes everything before the first X; an external ID that starts with X would
            ' leave an empty string for CInt.
            externalID = CInt(Microsoft.VisualBasic.Left(mExternalClientID, result - 1))
        Else
            externalID = CInt(mExternalClientID)
        End If

        client = New clsWBClient(GetClientIDFromExternalClientID(externalID, isClientFound))

        ' The comparison is case-insensitive, so "balanceoutstanding" and "BalanceOutstanding"
        ' both select every invoice for the client.
        isUnallocatedCash = mInvoiceReference.ToLower = "balanceoutstanding"
        If Not isUnallocatedCash Then
            invoiceID = GetInvoiceIDFromClientIDAndInvNumber(client.ClientID, mInvoiceReference, isClientFound)
            ' An invoice number that does not resolve leaves the list empty, which later yields
            ' InvoiceValid False and no Policy elements.
            If invoiceID > 0 Then invoices.Add(New clsInvoice(invoiceID))
        Else
            invoices = GetClientInvoices(client.ClientID)
        End If


        With xml
            ' The funding reply uses the same root element name as the payment reply.
            With .NewElement("OnlinePaymentResponse")

                ' Broker information
                With .NewElement("Broker")
                    .NewTextElement("CompanyName", mCompanyName,, , True)
                    .NewTextElement("PremiumFundingBrokerCode", mFunderBrokerCode)
                End With

                ' Client information
                With .NewElement("Client")
                    .NewTextElement("ClientReference", mClientReference.ToUpper,, , True)
                    .NewTextElement("ABN", client.ABN,, , True)
                    .NewTextElement("Name", client.Name,, , True)
                    .NewTextElement("RegisteredName", client.TradingName,, , True)
                    .NewTextElement("BrokerID", client.Code,, , True)
                    .NewTextElement("UniqueClientId", CStr(client.ExternalClientID),, , True)

                    With .NewElement("PostalAddress")
                        .NewTextElement("Address1", client.PostalAddress.Address1,, , True)
                        .NewTextElement("Address2", client.PostalAddress.Address2,, , True)
                        .NewTextElement("Suburb", client.PostalAddress.City,, , True)
                        .NewTextElement("State", client.PostalAddress.State,, , True)
                        .NewTextElement("Postcode", client.PostalAddress.Postcode,, , True)
                    End With

                    With .NewElement("StreetAddress")
                        .NewTextElement("Address1", client.StreetAddress.Address1,, , True)
                        .NewTextElement("Address2", client.StreetAddress.Address2,, , True)
                        .NewTextElement("Suburb", client.StreetAddress.City,, , True)
                        .NewTextElement("State", client.StreetAddress.State,, , True)
                        .NewTextElement("Postcode", client.StreetAddress.Postcode,, , True)
                    End With
                    .NewTextElement("Telephone", client.Telephone,, , True)
                    .NewTextElement("Fax", client.Fax,, , True)
                    .NewTextElement("Email", client.Email,, , True)

                    .NewTextElement("FSRAType", client.FundMLComplianceCode,, , True)

                    ' .Myself passes the Client element being built, so contact and account
                    ' manager details nest inside <Client>.
                    FundMLInsertContact(.Myself, client.GetPrimaryContact)
                    FundMLInsertAccountManager(.Myself, New clsAccountManager(client.AccountManagerID))
                End With

                ' Must run before the BalanceOutstanding element is written, because it is what
                ' sets mClientBalance.
                FundMLInsertPolicies(.Myself, New clsFunder(mFunderID), client, invoices, isUnallocatedCash)

                .NewTextElement("ClientValid", (client.ClientID > 0).ToString,, , True)

                .NewTextElement("InvoiceValid", (invoices.Count > 0).ToString,, , True)

                ' mClientBalance here is the sum of the Amount values just written, including a
                ' negative unallocated-cash entry if one was added.
                .NewTextElement("BalanceOutstanding", FundMLCurrency(mClientBalance),, , True)
            End With
        End With

        Return xml.Document
    End Function

    ''' <summary>
    ''' Writes a &lt;Policies&gt; element with one &lt;Policy&gt; per invoice and underwriter pair,
    ''' plus an optional unallocated-cash entry. Each invoice's client risk transactions are grouped
    ''' by section, and each section is assigned to the underwriter of its first normal risk.
    ''' Sections sharing an underwriter are merged, so a section 10 and a section 11 both under
    ''' underwriter 5 become one Policy.
    ''' </summary>
    Private Function FundMLInsertPolicies(element As clsXmlElement, funder As clsFunder, client As clsWBClient, invoices As IEnumerable(Of clsInvoice), isUnallocatedCash As Boolean) As clsXmlElement
        Dim policy As clsPolicy = Nothing

        Dim funderClass As FunderClass
        Dim amounts As New List(Of Decimal)

        ' <Policies>
        Dim policiesElement As clsXmlElement = element.NewElement("Policies")

        ' unallocated cash policy
        If isUnallocatedCash Then
            ' Only a positive unallocated cash balance adds the cash entry; zero or negative
            ' balances add nothing.
            If client.UnallocatedCash <> 0 Then
                If client.UnallocatedCash > 0 Then
                    FundMLInsertUnallocatedCashPolicy(policiesElement, client, amounts)
                End If
            End If
        End If

        For Each invoice As clsInvoice In invoices
            ' The policy and its funder class are reloaded only when the PolicyID differs from the
            ' previous invoice's, so consecutive invoices on one policy reuse the loaded objects.
            If policy Is Nothing Then
                policy = New clsPolicy(invoice.PolicyID)
                funderClass = GetFunderClassFromClassID(policy.ClassID)
            Else
                If policy.PolicyID <> invoice.PolicyID Then
                    policy = New clsPolicy(invoice.PolicyID)
                    funderClass = GetFunderClassFromClassID(policy.ClassID)
                End If
            End If

            ' these are the risk-section-underwriter
            Dim trans As IEnumerable(Of clsRiskTransaction) = invoice.RiskTrans.Where(Function(riskTran) riskTran.Risk.ClientID = client.ClientID)
            Dim sectionGroups = trans.GroupBy(Function(riskTran) riskTran.Risk.SectionID)

            ' Put invoice riskTransactions grouped by underwriterID
            Dim transByUnderwriter As New Dictionary(Of Integer, List(Of clsRiskTransaction))
            For Each sectionGroup As IGrouping(Of Integer, clsRiskTransaction) In sectionGroups
                ' First requires each section group to contain at least one normal risk; otherwise
                ' an exception is thrown and no reply is built.
                Dim normalUnderwriterID As Integer = (From riskTran In sectionGroup Where riskTran.Risk.IsNormal Select riskTran.Risk.UnderwriterID).First
                If transByUnderwriter.ContainsKey(normalUnderwriterID) Then
                    transByUnderwriter(normalUnderwriterID).AddRange(sectionGroup)
                Else
                    transByUnderwriter.Add(normalUnderwriterID, sectionGroup.ToList)
                End If
            Next


            'Loop through final underwriter groupings for sending to funder
            For Each underwriterTrans As List(Of clsRiskTransaction) In transByUnderwriter.Values
                Dim normalRisk As clsRisk = (From riskTran In underwriterTrans Where riskTran.Risk.IsNormal Select riskTran.Risk).First
                ' By default the funded amount is the client balance of the merged transactions;
                ' for a quote invoice it is replaced by the total premium.
                Dim pAmount As Decimal = underwriterTrans.ClientBalance

                If invoice.Category.IsQuote Then
                    pAmount = underwriterTrans.Premium.TotalPremiumTotal
                End If

                FundMLInsertPolicy(policiesElement, funder,
                               funderClass,
                                normalRisk.PolicyNumber,
                               invoice, False, policy.IsCoinsurance, pAmount,
                               policy.ComplianceType,
                               client,
                               normalRisk.Underwriter, amounts)
            Next
        Next

        ' The sum covers every amount added by FundMLInsertPolicy and
        ' FundMLInsertUnallocatedCashPolicy during this call.
        mClientBalance = amounts.Sum

        Return policiesElement
    End Function

    ''' <summary>
    ''' Writes one &lt;Policy&gt; element and appends its amount to the shared list. The invoice
    ''' category is mapped to a TransactionType, and a category that cannot be funded throws
    ''' clsError, which aborts the whole reply. A funding invoice record is saved first so its
    ''' UniqueID can be sent as the BrokerID.
    ''' </summary>
    Private Sub FundMLInsertPolicy(element As clsXmlElement, funder As clsFunder, funderClass As FunderClass, policyNumber As String, invoice As clsInvoice, isPreviouslyFunded As Boolean, isCoinsurance As Boolean, amount As Decimal, fsraType As Compliance, client As clsWBClient, underwriter As clsUnderwriter, amounts As List(Of Decimal))
        ' The first risk transaction's invoice reference is used for both SecondaryReference and
        ' BillerReference.
        Dim riskTranReference As String = invoice.RiskTrans.First.InvoiceReference
        Dim clientInvoice As clsFundMLInvoice = New clsFundMLInvoice(invoice.InvoiceID, client.ClientID, underwriter.UnderwriterID)
        ' Save runs before UniqueID is read, so the BrokerID sent is the one read from the saved
        ' record.
        clientInvoice.Save()
        Dim clientInvoiceBrokerID As String = clientInvoice.UniqueID

        '<Policy>
        Dim policyElement As clsXmlElement = element.NewElement("Policy")

        ' <PolicyNumber>
        policyElement.NewTextElement("PolicyNumber", policyNumber,, , True)

        ' <InvoiceNumber>
        policyElement.NewTextElement("InvoiceNumber", invoice.InvoiceNumber,, , True)

        ' <SecondaryReference> Only needed for Macquarie Premium Funding
        ' The BillerReference for providing in the SecondaryReference for processing remittances
        If funder.IsMacquariePacific AndAlso IsRegisteredForDEFT Then
            ' The SecondaryReference element is added only when the funder flag is set, the ledger
            ' is DEFT-registered and the reference starts with the configured DEFT biller code.
            If riskTranReference.StartsWith(gSystemOptions.DeftBillerCode) Then
                policyElement.NewTextElement("SecondaryReference", riskTranReference,, , True)
            End If
        End If


        ' <BillerReference>
        If IsRegisteredForDEFT Then
            policyElement.NewTextElement("BillerReference", riskTranReference,, , True)
        Else
            policyElement.NewTextElement("BillerReference", String.Empty,, , True)
        End If

        ' <BrokerID>
        policyElement.NewTextElement("BrokerID", clientInvoiceBrokerID,, , True)

        ' <BrokerPolicyID>
        policyElement.NewTextElement("BrokerPolicyID", invoice.PolicyID.ToString,, , True)

        ' <Class>
        policyElement.NewTextElement("Class", funderClass.ToString,, , True)

        ' Myself passes the Policy element itself, so <Underwriter> nests inside <Policy>.
        FundMLInsertUnderwriter(policyElement.Myself, underwriter)

        ' <TransactionType>
        Dim transactionType As String
        ' <InvoiceCategory>
        Dim invoiceCategory As strInvoiceCategory = invoice.Category
        ' Use the Table Containing the Matching Transaction if the Category is Cancellation
        If invoiceCategory = strInvoiceCategory.CancelCancellation Then
            ' A cancelled cancellation takes the category of the invoice it reinstates, so it is
            ' reported as that invoice's transaction type rather than as a cancellation.
            invoiceCategory = GetReinstatedInvoiceCategory(invoice)
        End If
        ' Quotes...
        transactionType = ""

        If invoiceCategory.IsQuote Then
            transactionType = "Quote"
        ElseIf invoiceCategory.IsFinancial Then
            ' NewBusiness is tested before IsNewPolicy, so it keeps the "NewBusiness" label even
            ' if IsNewPolicy would also be true for it.
            If invoiceCategory = strInvoiceCategory.NewBusiness Then
                transactionType = "NewBusiness"
            ElseIf invoiceCategory.IsNewPolicy Then
                transactionType = "Renewal"
            ElseIf invoiceCategory = strInvoiceCategory.Adjustment Then
                transactionType = "Adjustment"
            ElseIf invoiceCategory.IsEndorsement Then
                transactionType = "Endorsement"
            ElseIf invoiceCategory = strInvoiceCategory.EndorsementCancellation Then
                transactionType = "Endorsement"
            ElseIf invoiceCategory.IsCancellation Then
                transactionType = "Cancellation"
            Else
                ' A financial category that matches none of the branches above cannot be funded.
                Throw New clsError(invoiceCategory.Description & " cannot be funded.")
            End If
        Else
            ' Neither a quote nor financial, so funding is refused.
            Throw New clsError(invoiceCategory.Description & " cannot be funded.")
        End If

        policyElement.NewTextElement("TransactionType", transactionType,, , True)

        ' <InceptionDate>
        policyElement.NewTextElement("InceptionDate", FundMLDate(invoice.InceptionDate),, , True)

        ' <ExpiryDate>
        policyElement.NewTextElement("ExpiryDate", FundMLDate(invoice.ExpiryDate),, , True)

        ' <InsuredName>  
        policyElement.NewTextElement("InsuredName", GetInsuredNameFromInvoiceID(invoice.InvoiceID),, , True)

        ' <IsPreviouslyFunded>
        policyElement.NewTextElement("IsPreviouslyFunded", If(isPreviouslyFunded, "Y", "N"),, , True)

        ' <IsCoinsurance>
        policyElement.NewTextElement("IsCoinsurance", If(isCoinsurance, "Y", "N"),, , True)

        ' <Amount>
        amounts.Add(amount)
        ' The amount is recorded in the list before being formatted, so the running total uses the
        ' unrounded Decimal.
        policyElement.NewTextElement("Amount", FundMLCurrency(amount),, , True)

        ' <FSRAType>
        policyElement.NewTextElement("FSRAType", GetFundMLComplianceCode(fsraType),, , True)

        ' <FunderLoanNumber>
        Dim funderloannumber As String = GetCurrentFunderLoanNumberFromPolicyID(funder.Code, invoice.PolicyID, client.ClientID)
        ' FunderLoanNumber is written only when a current loan number exists for this funder,
        ' policy and client.
        If Not String.IsNullOrEmpty(funderloannumber) Then
            policyElement.NewTextElement("FunderLoanNumber", funderloannumber,, , True)
        End If
    End Sub

    ''' <summary>
    ''' Writes the underwriter's ABN, name and code under the given element; each call adds a new
    ''' &lt;Underwriter&gt; child.
    ''' </summary>
    Private Sub FundMLInsertUnderwriter(element As clsXmlElement, underwriter As clsUnderwriter)
        ' <Underwriter>
        Dim underwriterElement As clsXmlElement = element.NewElement("Underwriter")

        ' <ABN>
        underwriterElement.NewTextElement("ABN", underwriter.ABN,, , True)

        ' <Name>
        underwriterElement.NewTextElement("Name", underwriter.Name,, , True)

        ' <BrokerID>
        underwriterElement.NewTextElement("BrokerID", underwriter.Code,, , True)
    End Sub

    ''' <summary>
    ''' Writes a Policy entry made entirely of fixed literal values except the amount, which is the
    ''' client's unallocated cash negated. For example 150.00 of unallocated cash gives an Amount of
    ''' -150.00, lowering the total reported as BalanceOutstanding.
    ''' </summary>
    Private Sub FundMLInsertUnallocatedCashPolicy(element As clsXmlElement, client As clsWBClient, amounts As List(Of Decimal))
        Dim amount As Decimal

        ' <Policy>
        Dim policyElement As clsXmlElement = element.NewElement("Policy")

        ' <PolicyNumber>
        policyElement.NewTextElement("PolicyNumber", "Sundry",, , True)

        ' <InvoiceNumber>
        policyElement.NewTextElement("InvoiceNumber", "Sundry",, , True)

        ' <BrokerID>
        policyElement.NewTextElement("BrokerID", "FP:" & Guid.Empty.ToString,, , True)

        ' <BrokerPolicyID>
        policyElement.NewTextElement("BrokerPolicyID", "0",, , True)

        ' <Class>
        policyElement.NewTextElement("Class", "CSH",, , True)

        ' <Underwriter>
        Dim underwriterElement As clsXmlElement = policyElement.NewElement("Underwriter")

        ' <ABN>
        underwriterElement.NewTextElement("ABN", "00 000 000 000",, , True)

        ' <Name>
        underwriterElement.NewTextElement("Name", "Cash",, , True)

        ' <BrokerID>
        underwriterElement.NewTextElement("BrokerID", "Cash",, , True)

        ' <TransactionType>
        policyElement.NewTextElement("TransactionType", "Sundry",, , True)

        ' <InceptionDate>
        policyElement.NewTextElement("InceptionDate", FundMLDate(Date.Today),, , True)

        ' <ExpiryDate>
        policyElement.NewTextElement("ExpiryDate", FundMLDate(Date.Today),, , True)

        ' <InsuredName>
        policyElement.NewTextElement("InsuredName", "Sundry",, , True)

        ' <IsPreviouslyFunded>
        policyElement.NewTextElement("IsPreviouslyFunded", "N",, , True)

        ' <IsCoinsurance>
        policyElement.NewTextElement("IsCoinsurance", "N",, , True)

        ' <Amount>
        amount = -client.UnallocatedCash
        ' The negated amount joins the same list as the invoice amounts, so it is included in
        ' mClientBalance.
        amounts.Add(amount)
        policyElement.NewTextElement("Amount", FundMLCurrency(amount),, , True)

        ' <FSRAType>
        policyElement.NewTextElement("FSRAType", "U",, , True)
    End Sub

    ''' <summary>
    ''' A missing contact still produces &lt;Contact&gt; with all five children, each holding an
    ''' empty string.
    ''' </summary>
    Private Function FundMLInsertContact(element As clsXmlElement, contact As clsContact) As clsXmlElement
        ' <Contact>
        Dim contactElement As clsXmlElement = element.NewElement("Contact")

        With contactElement
            ' <Name>
            .NewTextElement("Name", If(contact Is Nothing, "", contact.FullName),, , True)

            ' <Telephone>
            .NewTextElement("Telephone", If(contact Is Nothing, "", contact.Telephone),, , True)

            ' <Mobile>
            .NewTextElement("Mobile", If(contact Is Nothing, "", contact.Mobile),, , True)

            ' <Fax>
            .NewTextElement("Fax", If(contact Is Nothing, "", contact.Fax),, , True)

            ' <Email>
            .NewTextElement("Email", If(contact Is Nothing, "", contact.Email),, , True)
        End With

        Return contactElement
    End Function

    ''' <summary>
    ''' Like FundMLInsertContact, a null account manager yields empty children. Mobile is always
    ''' written empty because no account manager field is read for it.
    ''' </summary>
    Private Sub FundMLInsertAccountManager(element As clsXmlElement, accountManager As clsAccountManager)
        ' <AccountManager>
        Dim accountManagerElement As clsXmlElement = element.NewElement("AccountManager")

        With accountManagerElement
            ' <Name>
            .NewTextElement("Name", If(accountManager Is Nothing, "", accountManager.Abbrev),, , True)

            ' <BrokerID>
            .NewTextElement("BrokerID", If(accountManager Is Nothing, "", accountManager.Code),, , True)

            ' <Telephone>
            .NewTextElement("Telephone", If(accountManager Is Nothing, "", accountManager.Telephone),, , True)

            ' <Mobile>
            .NewTextElement("Mobile", "",, , True)

            ' <Fax>
            .NewTextElement("Fax", If(accountManager Is Nothing, "", accountManager.Fax),, , True)

            ' <Email>
            .NewTextElement("Email", If(accountManager Is Nothing, "", accountManager.Email),, , True)
        End With

    End Sub

    Private Function OnlinePaymentResponseXML() As XmlDocument
        ' Function returns the XmlDocument for ValidatePayment Web Service method
        ' depending on the DEFT preference mIsRegisteredForDEFT, it either 
        '   inserts the DEFT referencec in the BillerReference element otherwise
        '   sets a blank

        Dim xml As New clsXmlDocument

        Dim result As Integer
        Dim isClientFound As Boolean
        Dim externalID As Integer
        Dim clientID As Integer
        Dim invoiceID As Integer
        Dim deftRef As String

        ' Same X split as in the funding reply: the part before the first X becomes the numeric
        ' external ID, and the flag is True only when there is no X.
        result = InStr(mExternalClientID, "X")
        isClientFound = (result <= 0)
        If Not isClientFound Then
            externalID = CInt(Microsoft.VisualBasic.Left(mExternalClientID, result - 1))
        Else
            externalID = CInt(mExternalClientID)
        End If

        ' If the response is balanceoutstanding, the deftRef is the DEFT code (currently 829) plus the last digit of the ledger plus the client ID
        clientID = GetClientIDFromExternalClientID(externalID, isClientFound)
        invoiceID = GetInvoiceIDFromClientIDAndInvNumber(clientID, mInvoiceReference, isClientFound)

        ' Only used for the non-balance DEFT branch below, but it is looked up on every call.
        deftRef = GetInvoiceReferenceFromClientIDAndInvNumber(clientID, invoiceID)

        xml.NewElement("OnlinePaymentResponse")

        With xml.DocumentElement
            .NewTextElement("CompanyName", mCompanyName,, , True)
            ' ClientReference and InvoiceReference are written on every reply, whether or not the
            ' client or invoice resolved.
            .NewTextElement("ClientReference", mClientReference.ToUpper,, , True)
            .NewTextElement("InvoiceReference", mInvoiceReference,, , True)

            If mIsRegisteredForDEFT Then
                If mInvoiceReference.ToLower = "balanceoutstanding" Then
                    ' For a balance query the biller reference is built, not looked up: "829", the
                    ' ledger's last character, then the numeric external ID. Ledger "A5" with
                    ' external ID 123 gives "8295123".
                    .NewTextElement("BillerReference", "829" & Microsoft.VisualBasic.Right$(mLedgerID, 1) & externalID.ToString,, , True)
                Else
                    ' Drops the first six characters and the last one: a reference "ABCDEF12345Z"
                    ' becomes "12345".
                    .NewTextElement("BillerReference", Microsoft.VisualBasic.Mid$(deftRef, 7, Microsoft.VisualBasic.Len(deftRef) - 6 - 1),, , True)
                End If
            Else
                .NewTextElement("BillerReference", String.Empty,, , True)
            End If

            ' A client that did not resolve gives False here, but the reply is still built, with
            ' its balance looked up for that unresolved ID.
            .NewTextElement("ClientValid", (clientID > 0).ToString,, , True)

            If mInvoiceReference.ToLower = "balanceoutstanding" Then
                ' "All" replaces True/False so the caller can tell a whole-balance query from a
                ' single-invoice one.
                .NewTextElement("InvoiceValid", "All",, , True)

                ' FormatNumber with two decimals and a leading digit: 0.5 is written as "0.50",
                ' with grouping separators taken from the server's regional settings.
                .NewTextElement("BalanceOutstanding", FormatNumber(GetBalanceFromClientIDAndInvoiceID(clientID, True, isClientFound, 0), 2, True),, , True)
            Else
                .NewTextElement("InvoiceValid", (invoiceID > 0).ToString,, , True)

                .NewTextElement("BalanceOutstanding", FormatNumber(GetBalanceFromClientIDAndInvoiceID(clientID, False, isClientFound, invoiceID), 2, True),, , True)
            End If
        End With

        Return xml.Document
    End Function

    ''' <summary>
    ''' Creates a child element with text through the raw XmlNode API; Node must belong to a
    ''' document, because the element is created through OwnerDocument.
    ''' </summary>
    Private Function CreateElementValue(Node As XmlNode, Name As String, Value As String) As XmlElement
        Dim element As XmlElement
        element = Node.OwnerDocument.CreateElement(Name)
        element.InnerText = Value
        Node.AppendChild(element)
        Return element
    End Function

    ''' <summary>
    ''' A document node's OwnerDocument is Nothing, so the document itself is used to create the
    ''' element when Node is an XmlDocument.
    ''' </summary>
    Private Function CreateElement(Node As XmlNode, Name As String) As XmlElement
        Dim element As XmlElement
        If Node.NodeType = XmlNodeType.Document Then
            element = DirectCast(Node, XmlDocument).CreateElement(Name)
        Else
            element = Node.OwnerDocument.CreateElement(Name)
        End If
        Node.AppendChild(element)
        Return element
    End Function
#End Region

    <WebMethod()>
    Public Function ExecuteQuery(xmlQueryResults() As Byte) As Byte()
        ' Each call creates a new client-service instance and returns its result bytes unchanged;
        ' no ledger connection or credential check happens in this class first.
        Dim webService As New EvveLioNowClientWebService.EvveLioNowClientWebService
        Return webService.ExecuteQuery(xmlQueryResults)
    End Function

    <WebMethod()>
    Public Function ExecuteNonQueries(xmlQueryResults() As Byte) As Byte()
        ' Same pass-through as ExecuteQuery, forwarding to ExecuteNonQueries.
        Dim webService As New EvveLioNowClientWebService.EvveLioNowClientWebService
        Return webService.ExecuteNonQueries(xmlQueryResults)
    End Function

    <WebMethod()>
    Public Function EvveLioNowWebServiceVersion() As String
        ' Returns the other service's version string, unlike EvvelioWebServiceVersion, which wraps
        ' this service's version in XML.
        Dim webService As New EvveLioNowClientWebService.EvveLioNowClientWebService
        Return webService.WebServiceVersion
    End Function
End Class
