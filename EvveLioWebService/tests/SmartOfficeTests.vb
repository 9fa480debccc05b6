''' <summary>
''' Drives SmartOfficeClient end to end. Each test seeds a ledger with the SmartOffice rows, builds
''' an EIS message whose vendor and login match those rows, sends it, and checks both the XML answer
''' and the rows written. Message wraps every client fragment in its own Message element with office
''' 01Test and fixed postal and street addresses. Statuses reads back one status description per
''' Message, in document order. The seeded sequences, default group, account manager and associate
''' explain the IDs, codes and links the add tests expect, while the error tests change the ledger
''' or the message one step at a time.
''' </summary>
Public Class SmartOfficeTests

    ''' <summary>
    ''' Ledger 01Test registered for SmartOffice with vendor 42, user web/secret, the default group,
    ''' account manager and associate, the client sequences, and an existing client EXIST (ID 5).
    ''' </summary>
    Private Const SmartOffice As String =
        "INSERT INTO Registration (OPG, SmartOffice, BankType, QlikSense) VALUES (0, 1, 0, 0);" &
        "INSERT INTO SystemOption (OptionName, OptionValue) VALUES ('VERSNO', '4'), ('VERSBUILD', '12'), ('BROKERNAME', 'Demo Brokers'), ('DEFTBILLERCODE', '829');" &
        "INSERT INTO SmartOfficeOption (OptionName, OptionValue) VALUES ('VendorID', '42'), ('DefaultClientGroup', '2'), ('DefaultAccountManager', '3'), ('DefaultAssociate', '4');" &
        "INSERT INTO wb_User (UserID, UserCode, Password, SecurityLevelID) VALUES (1, 'web', '49322F26DDDA9F39F5C895C4D294AFEB', 5);" &
        "INSERT INTO ClientGroup (ClientGroupID, Code) VALUES (2, 'GEN'), (9, 'VIP');" &
        "INSERT INTO AccountManager (AccountManagerID, Code, Abbrev) VALUES (3, 'AM1', 'Alice');" &
        "INSERT INTO SubInter (SubInterID, Code, Abbrev) VALUES (4, 'AS1', 'Assoc');" &
        "INSERT INTO SequenceNumber (SequenceNumberID, CurrentValue) VALUES (6, 5), (122, 500);" &
        "INSERT INTO SequenceString (SequenceStringID, CurrentValue, MinValue, MaxValue) VALUES (110, 'SO0009', 'SO0001', 'SO9999');" &
        "INSERT INTO Client (ClientID, ExternalClientID, Code, Name, FSRAType, AccountManagerID, SubInterID, ClientGroupID) VALUES (5, 400, 'EXIST', 'Existing Ltd', 1, 3, 4, 2)"

    ''' <summary>
    ''' Fragments are joined as raw text between OfficeID and the addresses, so each must be
    ''' well-formed XML with no namespace; that is what lets tests later select //OfficeID and
    ''' //UserLoginPassword by plain name.
    ''' </summary>
    Private Shared Function Message(action As String, ParamArray clients() As String) As XmlDocument
        Dim document As New XmlDocument
        document.LoadXml("<EISMessage><EISSessionActionCode>" & action & "</EISSessionActionCode>" &
            "<SenderSystemInformation><VendorUniqueID>42</VendorUniqueID><UserLoginId>web</UserLoginId><UserLoginPassword>secret</UserLoginPassword></SenderSystemInformation>" &
            "<Messages>" & String.Concat(clients.Select(Function(c) "<Message><EvveLio><client><OfficeID>01Test</OfficeID>" & c &
                "<PostalAddress><PostalAddress1>1 Post St</PostalAddress1><PostalAddressCity>Sydney</PostalAddressCity><PostalAddressPC>2000</PostalAddressPC><PostalAddressState>NSW</PostalAddressState></PostalAddress>" &
                "<StreetAddress><Address1>2 Street Rd</Address1><City>Sydney</City><PostCode>2000</PostCode><AddressState>NSW</AddressState></StreetAddress></client></EvveLio></Message>")) &
            "</Messages></EISMessage>")
        Return document
    End Function

    Private Shared Function Import(message As XmlDocument) As XmlDocument
        Return New EvveLioWebService().SmartOfficeClient(message)
    End Function

    Private Shared Function Statuses(answer As XmlDocument) As List(Of String)
        ' Matching by local-name() ignores any namespace on the answer, and a Message without a
        ' status description would throw rather than be skipped.
        Return answer.SelectNodes("//*[local-name()='Messages']/*[local-name()='Message']").Cast(Of XmlNode).Select(Function(m) m.SelectSingleNode("*[local-name()='MessageStatus']/*[local-name()='MessageStatusDescription']").InnerText).ToList()
    End Function

    ''' <summary>
    ''' The second contact is the primary one, so the add test expects it first in SortOrder and as
    ''' the client's PrimaryContactID even though it is listed second.
    ''' </summary>
    Private Const TwoContacts As String =
        "<Contacts><Contact><FirstName>Fay</FirstName><Surname>First</Surname><SOContactID>C1</SOContactID></Contact>" &
        "<Contact><FirstName>Pat</FirstName><Surname>Primary</Surname><EmailAddress>pat@example.com</EmailAddress><SOContactID>C2</SOContactID><PrimaryContact>Y</PrimaryContact></Contact></Contacts>"

    <Fact>
    Public Sub AddClientCreatesTheClientItsContactsAndTheirSmartOfficeLinks()
        Dim ledger As String = NewLedger(SmartOffice)
        ' The lower-case code, the VIP group and the missing account manager and associate
        ' exercise upper-casing, lookup by group code and the SmartOfficeOption defaults of 3 and
        ' 4.
        Dim answer As XmlDocument = Import(Message("AddClient", "<Code>newco</Code><Name>New Co</Name><ClientGroup>VIP</ClientGroup><ExtSysClientCode>SO-1</ExtSysClientCode><FSGDate>2026-03-01</FSGDate><FSGVersion>v2</FSGVersion>" & TwoContacts))
        Assert.Equal({"Success"}, Statuses(answer))
        Assert.Equal("Success", Text(answer, "MessageStatusDescription"))
        Assert.Equal("New Client Added", Text(answer, "UpdDesc"))
        ' The expected ClientID 6 and ExternalClientID 501 are each one past the SequenceNumber
        ' values 5 and 500 seeded in the fixture.
        Assert.Equal("6", Text(answer, "UpdClientId"))
        Assert.Equal(2, answer.SelectNodes("//*[local-name()='Contact']").Count)

        Dim client As DataRow = Query(ledger, "SELECT * FROM Client WHERE ClientID = 6").Rows(0)
        ' The postal address lands in Address1 and the street address in AltAddress1.
        Assert.Equal({"NEWCO", "New Co", "1 Post St", "2 Street Rd", "SmartOffice"}, {client("Code"), client("Name"), client("Address1"), client("AltAddress1"), client("Creator")})
        Assert.Equal({501, 9, 3, 4}, {client("ExternalClientID"), client("ClientGroupID"), client("AccountManagerID"), client("SubInterID")})
        Dim contacts As DataTable = Query(ledger, "SELECT ClientContactID, FirstName, SortOrder FROM ClientContact WHERE ClientID = 6 ORDER BY SortOrder")
        Assert.Equal("Pat", contacts.Rows(0)("FirstName"))
        Assert.Equal(1, contacts.Rows(0)("SortOrder"))
        Assert.Equal(contacts.Rows(0)("ClientContactID"), client("PrimaryContactID"))
        Assert.True(CInt(contacts.Rows(1)("SortOrder")) > 1)
        Assert.Equal("SO-1", Query(ledger, "SELECT SmartOfficeClientRef FROM SmartOfficeClient WHERE ClientID = 6").Rows(0)(0))
        ' Each of the two contacts gets its own SmartOfficeClientContact link row.
        Assert.Equal(2, Query(ledger, "SELECT SmartOfficeContactRef FROM SmartOfficeClientContact").Rows.Count)
        Assert.Equal("v2", Query(ledger, "SELECT Version FROM ClientFSG WHERE ClientID = 6 AND FSGDate = '2026-03-01'").Rows(0)(0))
        Assert.Equal("New", Query(ledger, "SELECT FieldName FROM AuditLog WHERE ParentID = 6").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ABlankCodeTakesTheNextSmartOfficeClientNumber()
        Dim ledger As String = NewLedger(SmartOffice)
        ' With no Code, the client takes the next SequenceString value: SO0009 + 1 = SO0010.
        Assert.Equal({"Success"}, Statuses(Import(Message("AddClient", "<Name>No Code</Name>"))))
        Assert.Equal("SO0010", Query(ledger, "SELECT Code FROM Client WHERE Name = 'No Code'").Rows(0)(0))
        ' At MaxValue the sequence starts again at MinValue; a code that wraps does too.
        Execute(ledger, "UPDATE SequenceString SET CurrentValue = 'SO9999'")
        Import(Message("AddClient", "<Name>At Max</Name>"))
        Assert.Equal("SO0001", Query(ledger, "SELECT Code FROM Client WHERE Name = 'At Max'").Rows(0)(0))
        ' ZZ99 is below MaxValue ZZZZ, so here the restart at MinValue comes from incrementing
        ' ZZ99 carrying out of every character.
        Execute(ledger, "UPDATE SequenceString SET CurrentValue = 'ZZ99', MinValue = 'WR01', MaxValue = 'ZZZZ'")
        Import(Message("AddClient", "<Name>Wrapped</Name>"))
        Assert.Equal("WR01", Query(ledger, "SELECT Code FROM Client WHERE Name = 'Wrapped'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UpdateClientSavesTheChangesAndItsContacts()
        Dim ledger As String = NewLedger(SmartOffice)
        Execute(ledger, "INSERT INTO ClientContact (ClientContactID, ClientID, FirstName, LastName, SortOrder) VALUES (20, 5, 'Old', 'Contact', 1)")
        ' The contact with ClientContactID 20 updates the existing row and the one without an ID
        ' adds a new row. ComplianceType 2 becomes FSRAType 2, while Code is not sent and stays
        ' EXIST.
        Dim answer As XmlDocument = Import(Message("UpdateClient", "<ClientID>5</ClientID><Name>Renamed Ltd</Name><AccountManager>none</AccountManager><ComplianceType>2</ComplianceType>" &
            "<Contacts><Contact><ClientContactID>20</ClientContactID><FirstName>Changed</FirstName><Surname>Contact</Surname></Contact><Contact><FirstName>Added</FirstName><Surname>Person</Surname></Contact></Contacts>"))
        Assert.Equal("Client Updated", Text(answer, "UpdDesc"))
        Assert.Equal({"Individual Contact Updated", "Individual Contact Added"}, answer.SelectNodes("//*[local-name()='Desc']").Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Dim client As DataRow = Query(ledger, "SELECT Code, Name, FSRAType FROM Client WHERE ClientID = 5").Rows(0)
        Assert.Equal({"EXIST", "Renamed Ltd"}, {client("Code"), client("Name")})
        Assert.Equal(2, client("FSRAType"))
        Assert.Equal({"Added", "Changed"}, Query(ledger, "SELECT FirstName FROM ClientContact WHERE ClientID = 5 ORDER BY FirstName").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        ' The update is expected to log two AuditLog entries for the client, in this order.
        Assert.Equal({"Amend", "Retail"}, Query(ledger, "SELECT FieldName FROM AuditLog WHERE ParentID = 5 ORDER BY LogID").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub UpdateClientKeepsTheStoredValuesThatTheMessageLeavesOut()
        Dim ledger As String = NewLedger(SmartOffice)
        ' These columns are set directly and then left out of the update message, so the client
        ' row must keep them along with its seeded FSRAType of 1.
        Execute(ledger, "UPDATE Client SET Country = 'Australia', AltCountry = 'New Zealand', Activity = 3, BusinessCodeID = 6322, ASICType = 2 WHERE ClientID = 5")
        Assert.Equal("Client Updated", Text(Import(Message("UpdateClient", "<ClientID>5</ClientID><Name>Existing Ltd</Name>")), "UpdDesc"))
        Dim client As DataRow = Query(ledger, "SELECT * FROM Client WHERE ClientID = 5").Rows(0)
        Assert.Equal({"Australia", "New Zealand"}, {client("Country"), client("AltCountry")})
        Assert.Equal({3, 6322, 2, 1}, {client("Activity"), client("BusinessCodeID"), client("ASICType"), client("FSRAType")})
    End Sub

    <Fact>
    Public Sub TheFirstConnectionMovesTheDsnPasswordIntoEidAndLaterOnesLeaveTheDsnAlone()
        NewLedger(SmartOffice)
        Dim dsn As String = IO.Path.Combine(GetLedgersFolder(), "01Test.dsn")
        ' The FID line is appended to the dsn that NewLedger wrote, which already holds UID and
        ' PWD lines.
        IO.File.AppendAllText(dsn, "FID=50505050" & vbCrLf)
        Assert.Equal({"Success"}, Statuses(Import(Message("AddClient", "<Code>ONE</Code><Name>One</Name>"))))
        Dim written As String = IO.File.ReadAllText(dsn)
        Assert.Contains("EID=", written)
        Assert.DoesNotContain("FID=", written)
        Assert.DoesNotContain("PWD=", written)
        Dim longAgo As New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        ' Backdating the file means any rewrite by the second import would move its write time,
        ' which the last assertion rules out.
        IO.File.SetLastWriteTimeUtc(dsn, longAgo)
        Assert.Equal({"Success"}, Statuses(Import(Message("AddClient", "<Code>TWO</Code><Name>Two</Name>"))))
        Assert.Equal(longAgo, IO.File.GetLastWriteTimeUtc(dsn))
    End Sub

    <Fact>
    Public Sub TheMessageTimeCarriesAnOffsetBehindUtc()
        NewLedger(SmartOffice)
        Dim zone As String = Environment.GetEnvironmentVariable("TZ")
        Try
            ' Etc/GMT+5 follows the POSIX sign convention and lies five hours behind UTC, so the
            ' time must end in -05:00. Clearing the cached zone data makes TimeZoneInfo.Local pick
            ' up the TZ change, and the Finally block restores both.
            Environment.SetEnvironmentVariable("TZ", "Etc/GMT+5")
            TimeZoneInfo.ClearCachedData()
            Assert.Matches("T\d\d:\d\d:\d\d-05:00$", Text(Import(Message("AddClient", "<Code>ONE</Code><Name>One</Name>")), "MessageDateTime"))
        Finally
            Environment.SetEnvironmentVariable("TZ", zone)
            TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub ABatchAnswersEachClientAndAPartialSuccess()
        NewLedger(SmartOffice)
        ' The second client reuses the seeded code EXIST in lower case, so it collides after
        ' upper-casing while the clients around it still import.
        Dim answer As XmlDocument = Import(Message("BatchInsertClient", "<Code>ONE</Code><Name>One</Name>" & TwoContacts, "<Code>exist</Code><Name>Duplicate</Name>", "<Code>TWO</Code><Name>Two</Name>"))
        Assert.Equal({"Success", "Exception", "Success"}, Statuses(answer))
        ' The document element's own status sums up the whole batch, separately from the
        ' per-Message statuses that Statuses reads.
        Assert.Equal("Partial Success", answer.DocumentElement.SelectSingleNode("*[local-name()='MessageStatus']/*[local-name()='MessageStatusDescription']").InnerText)
        ' Text returns the first match in the answer, which the test expects to be the failing
        ' client's description.
        Assert.Equal("Client code already exists", Text(answer, "ExtendedStatusDescription"))
        ' Only the first client sent contacts, and only its Message lists them.
        Assert.Equal(2, answer.SelectNodes("//*[local-name()='Contact']").Count)
    End Sub

    <Fact>
    Public Sub MessagesThatCannotBeImportedAnswerAnError()
        Dim ledger As String = NewLedger(SmartOffice)
        Dim unknownOffice As XmlDocument = Message("AddClient", "<Code>X</Code>")
        ' Only OfficeID changes, to an office with no dsn file in the ledgers folder, so the
        ' office lookup fails.
        unknownOffice.SelectSingleNode("//OfficeID").InnerText = "99Nowhere"
        Assert.Equal("Invalid OfficeID", Text(Import(unknownOffice), "ExtendedStatusDescription"))
        Assert.Equal("Action code is not supported", Text(Import(Message("DeleteClient", "<Code>X</Code>")), "ExtendedStatusDescription"))
        ' ClientID 77 is absent from the fixture, whose only client is 5.
        Assert.Equal("ClientID doesn't exists in EvveLio", Text(Import(Message("UpdateClient", "<ClientID>77</ClientID>")), "ExtendedStatusDescription"))
        Dim wrongPassword As XmlDocument = Message("AddClient", "<Code>X</Code>")
        wrongPassword.SelectSingleNode("//UserLoginPassword").InnerText = "wrong"
        Assert.Equal("Invalid LoginID and Password combination supplied", Text(Import(wrongPassword), "ExtendedStatusDescription"))
        ' From here the ledger changes build on each other: the vendor is still 43 when
        ' SmartOffice registration is switched off, so the final message shows that the
        ' registration check is reached first.
        Execute(ledger, "UPDATE SmartOfficeOption SET OptionValue = '43' WHERE OptionName = 'VendorID'")
        Assert.Equal("Invalid VendorID", Text(Import(Message("AddClient", "<Code>X</Code>")), "ExtendedStatusDescription"))
        Execute(ledger, "UPDATE Registration SET SmartOffice = 0")
        Assert.Equal("Ledger is not registered for SmartOffice.", Text(Import(Message("AddClient", "<Code>X</Code>")), "ExtendedStatusDescription"))
    End Sub

End Class
