' Reads a client-update request XML, applies it to the client database records and builds the
' reply XML. The outer class keeps the request's root element and exposes header values plus a
' lazily built sequence of client wrappers. Each client wrapper reads one client element and hands
' out wrappers for its contact elements, so every value is pulled from the XML at the moment it is
' asked for. ProcessClient walks the clients and adds or updates each client and its contacts
' through clsWBClient, clsContact and direct SQL. It appends a Message per client to a shared
' Messages body, and its error count decides the overall status placed ahead of that body.
Imports System.Xml

Public Class clsSmartOfficeClient
    Inherits clsXmlResponse

    ''' <summary>
    ''' Root element of the request document; every property of the outer class, including Clients,
    ''' resolves its path relative to this element.
    ''' </summary>
    Private mXml As clsXmlElement
    Public Sub New(xml As clsXmlDocument)
        MyBase.New(ResponseType.SmartOfficeClient, xml)

        ' Only the document element is kept, so header paths such as
        ' SenderSystemInformation/UserLoginId are resolved from the request root element rather
        ' than from the document node.
        mXml = xml.DocumentElement

    End Sub

    ''' <summary>
    ''' Read-only view over one client element of the request. Nothing is cached except a generated
    ''' Code, and every lookup gives an empty string or a stated default when the element is absent,
    ''' so callers can read any property without first checking the XML.
    ''' </summary>
    Private Class clsSmartOfficeClientInner
        Inherits clsSOClient

        Private ReadOnly mResponse As clsSmartOfficeClient
        Private ReadOnly mXml As clsXmlElement

        Public Sub New(response As clsSmartOfficeClient, xml As clsXmlElement)
            MyBase.New()

            mResponse = response
            mXml = xml
        End Sub

        ''' <summary>
        ''' Prefix used by every lookup in this class: each property builds its path as
        ''' ForwardSlash(ClientPath) followed by the element name, so changing this value moves all
        ''' client lookups at once. The contact wrapper does not use it and reads plain child names
        ''' instead.
        ''' </summary>
        Private ReadOnly Property ClientPath As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property ABN As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ABN", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ClientID As Integer
            Get
                ' A blank or missing ClientID gives 0, which ProcessClient treats as a request to
                ' add a new client; any non-blank value goes through CInt, so text that is not a
                ' number raises an exception.
                Dim lstrClientID = mXml.SelectText(ForwardSlash(ClientPath) & "ClientID", "")
                If String.IsNullOrEmpty(lstrClientID) Then Return 0
                Return CInt(lstrClientID)
            End Get
        End Property


        Public Overrides ReadOnly Property Code As String
            Get

                Dim lstrCode = mXml.SelectText(ForwardSlash(ClientPath) & "Code", "")
                ' A Static local in an instance property lives as long as this wrapper, so the
                ' first read with a blank Code takes one number from the SmartOfficeClientNumber
                ' sequence and later reads return that same value. ProcessClient reads Code
                ' several times for one client (the duplicate check, the error text and the
                ' assignment), and all of those reads must agree. Because Clients builds fresh
                ' wrappers each time it is enumerated, a new enumeration draws a new number.
                Static lstrNewCode As String = ""
                If String.IsNullOrEmpty(lstrCode) Then
                    If String.IsNullOrEmpty(lstrNewCode) Then
                        lstrNewCode = GetNextSequenceString(SequenceString.SmartOfficeClientNumber)
                    End If
                Else
                    lstrNewCode = lstrCode
                End If
                Return lstrNewCode

            End Get
        End Property

        Public Overrides ReadOnly Property DateTime As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "DateTime", "")
            End Get
        End Property

        Public Overrides ReadOnly Property DoingBusinessAs As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "DoingBusinessAs", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "Name", "")
            End Get
        End Property

        Public Overrides ReadOnly Property OfficeID As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "OfficeID", "")
            End Get
        End Property

        Public Overrides ReadOnly Property AccountManager As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "AccountManager", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Associate As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "Associate", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ClientGroup As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ClientGroup", "")
            End Get
        End Property

        ''' <summary>
        ''' Flag elements go through TextToBoolean, so how their text maps to True or False is
        ''' decided there, not in this class.
        ''' </summary>
        Public Overrides ReadOnly Property CrossRefClient As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "CrossRefClient", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property CrossRefClientVal As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "CrossRefClientVal", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Email As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "Email", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Fax As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "Fax", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Telephone As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "Telephone", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Web As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "Web", "")
            End Get
        End Property

        ''' <summary>
        ''' A new clsAddress is built on every read of the PostalAddress child; ProcessClient reads
        ''' this property once per address field, so each field comes from a fresh wrapper over the
        ''' same element.
        ''' </summary>
        Public Overrides ReadOnly Property PostalAddress As clsAddress
            Get
                Dim lstrPathPostalAddress As String = ForwardSlash(ClientPath) & "PostalAddress"
                Dim xmlAddress = mXml.SelectElement(lstrPathPostalAddress)
                Return New clsAddress(xmlAddress, AddressType.Postal)
            End Get
        End Property

        Public Overrides ReadOnly Property StreetAddress As clsAddress
            Get
                Dim lstrPathStreetAddress As String = ForwardSlash(ClientPath) & "StreetAddress"
                Dim xmlAddress = mXml.SelectElement(lstrPathStreetAddress)
                Return New clsAddress(xmlAddress, AddressType.Street)
            End Get
        End Property

        Public Overrides ReadOnly Property Activity As EntityActivity
            Get
                Dim lstrActivity = mXml.SelectText(ForwardSlash(ClientPath) & "Activity", "")
                ' Blank text gives EntityActivity.Active; otherwise the text goes through CInt and
                ' is cast to the enum, so "2" gives the member whose value is 2, and non-numeric
                ' text raises an exception.
                Return CType(If(String.IsNullOrEmpty(lstrActivity), CInt(EntityActivity.Active), CInt(lstrActivity)), EntityActivity)
            End Get
        End Property

        Public Overrides ReadOnly Property AnzsicCode As Integer
            Get
                Dim lstrAnzsicCode = mXml.SelectText(ForwardSlash(ClientPath) & "ANZSICCode", "")
                ' Blank text gives the value of BusinessCode.Other; anything else is converted by
                ' TextToInteger.
                Return If(String.IsNullOrEmpty(lstrAnzsicCode), CInt(BusinessCode.Other), TextToInteger(lstrAnzsicCode))
            End Get
        End Property

        Public Overrides ReadOnly Property Archivable As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "Archivable", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property ComplianceType As Compliance
            Get
                Dim lstrComplianceType = mXml.SelectText(ForwardSlash(ClientPath) & "ComplianceType", "")
                ' CType from a string to an enum converts the numeric text. A blank value gives
                ' Compliance.Unknown.
                Return If(String.IsNullOrEmpty(lstrComplianceType), Compliance.Unknown, CType(lstrComplianceType, Compliance))
            End Get
        End Property

        Public Overrides ReadOnly Property AccountName As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "AccountName", "")
            End Get
        End Property

        Public Overrides ReadOnly Property AccountNumber As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "AccountNumber", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ASICType As ASIC
            Get
                Dim lstrASICType = mXml.SelectText(ForwardSlash(ClientPath) & "ASICType", "")
                ' Blank text gives ASIC.NotApplicable; other text is converted to the enum through
                ' its numeric value, as ComplianceType does above.
                Return If(String.IsNullOrEmpty(lstrASICType), ASIC.NotApplicable, CType(lstrASICType, ASIC))
            End Get
        End Property

        Public Overrides ReadOnly Property BankBranchNumber As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "BankBranchNumber", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ContactByEmail As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "ContactByEmail", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property ContactByEmailVal As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ContactByEmailVal", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ContactByMail As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "ContactByMail", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property ContactByMailVal As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ContactByMailVal", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ContactByPhone As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "ContactByPhone", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property ContactByPhoneVal As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ContactByPhoneVal", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ContactBySms As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "ContactBySms", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property ContactBySmsVal As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ContactBySmsVal", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ExtSysClientCode As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ExtSysClientCode", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ElectronicDeliveryDate As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ElectronicDeliveryDate", "")
            End Get
        End Property

        Public Overrides ReadOnly Property FSGDate As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "FSGDate", "")
            End Get
        End Property

        Public Overrides ReadOnly Property FSGVersion As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "FSGVersion", "")
            End Get
        End Property

        Public Overrides ReadOnly Property LOALARQ As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "LOALARQ", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property LOALARQDate As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "LOALARQDate", "")
            End Get
        End Property

        Public Overrides ReadOnly Property LOE As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "LOE", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property LOEDate As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "LOEDate", "")
            End Get
        End Property

        Public Overrides ReadOnly Property MarketingMaterial As Boolean
            Get
                Return TextToBoolean(mXml.SelectText(ForwardSlash(ClientPath) & "MarketingMaterial", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property PrivacyDate As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "PrivacyDate", "")
            End Get
        End Property

        Public Overrides ReadOnly Property PrivacyVersion As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "PrivacyVersion", "")
            End Get
        End Property

        Public Overrides ReadOnly Property ModifiedBy As String
            Get
                Return mXml.SelectText(ForwardSlash(ClientPath) & "ModifiedBy", "")
            End Get
        End Property

        ''' <summary>
        ''' True only when the named child element has non-blank text. ProcessClient uses it during
        ''' updates so that Activity, ANZSICCode, ComplianceType and ASICType change only when the
        ''' request actually carries them, because their getters return defaults for missing
        ''' elements that would otherwise overwrite stored values.
        ''' </summary>
        Public Overrides Function HasValue(elementName As String) As Boolean
            Return Not String.IsNullOrEmpty(mXml.SelectText(ForwardSlash(ClientPath) & elementName, ""))
        End Function

        Public Overrides ReadOnly Property ClientContacts As IEnumerable(Of clsSOClientContact)
            Get
                Dim lstrPathContact As String
                lstrPathContact = ForwardSlash(ClientPath) & "Contacts/Contact"
                Dim xmlContact = mXml.SelectElements(lstrPathContact)
                ' The Select is lazy, so each enumeration creates new contact wrappers.
                ' ProcessClient enumerates this property several times for one client (Count, the
                ' For Each, Count again and Any), and each pass reads the Contact elements afresh.
                Return xmlContact.Select(Function(contact) New clsSOClientContactInner(Me, contact))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Read-only view over one Contact element. Unlike the client wrapper, it reads plain child
    ''' names relative to the Contact element, and missing children give empty strings.
    ''' </summary>
    Private Class clsSOClientContactInner
        Inherits clsSOClientContact

        Private ReadOnly mResponse As clsSmartOfficeClientInner
        Private ReadOnly mXml As clsXmlElement

        Public Sub New(response As clsSmartOfficeClientInner, xml As clsXmlElement)
            MyBase.New()
            mResponse = response
            mXml = xml
        End Sub

        Public Overrides ReadOnly Property ContactID As Integer
            Get
                ' Reads the ClientContactID child; ProcessClient treats a value greater than 0 as
                ' an existing contact to look up and anything else as a new contact.
                Return TextToInteger(mXml.SelectText("ClientContactID", ""))
            End Get
        End Property

        Public Overrides ReadOnly Property ContactKey As String
            Get
                Return mXml.SelectText("ContactKey", "")
            End Get
        End Property

        Public Overrides ReadOnly Property DateOfBirth As String
            Get
                ' The child element is spelled DateofBirth with a lower-case o, and XML names are
                ' case-sensitive, so this exact spelling is what matches.
                Return mXml.SelectText("DateofBirth", "")
            End Get
        End Property

        Public Overrides ReadOnly Property EmailAddress As String
            Get
                Return mXml.SelectText("EmailAddress", "")
            End Get
        End Property

        Public Overrides ReadOnly Property FaxNo As String
            Get
                Return mXml.SelectText("FaxNo", "")
            End Get
        End Property

        Public Overrides ReadOnly Property FirstName As String
            Get
                Return mXml.SelectText("FirstName", "")
            End Get
        End Property

        Public Overrides ReadOnly Property MobileNo As String
            Get
                Return mXml.SelectText("MobileNo", "")
            End Get
        End Property

        Public Overrides ReadOnly Property PhoneNo As String
            Get
                Return mXml.SelectText("PhoneNo", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Position As String
            Get
                Return mXml.SelectText("Position", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Salutation As String
            Get
                Return mXml.SelectText("Salutation", "")
            End Get
        End Property

        Public Overrides ReadOnly Property Surname As String
            Get
                Return mXml.SelectText("Surname", "")
            End Get
        End Property

        Public Overrides ReadOnly Property SOContactID As String
            Get
                Return mXml.SelectText("SOContactID", "")
            End Get
        End Property

        Public Overrides ReadOnly Property PrimaryContact As Boolean
            Get
                ' Only the exact text "Y" marks a primary contact; "y", "Yes" or a blank value all
                ' give False.
                Return mXml.SelectText("PrimaryContact", "") = "Y"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Sender details are read from the SenderSystemInformation child of the request root, and
    ''' missing elements give empty strings.
    ''' </summary>
    Public ReadOnly Property VendorUniqueID As String
        Get
            Return mXml.SelectText("SenderSystemInformation/VendorUniqueID", "")
        End Get
    End Property
    Public ReadOnly Property Username As String
        Get
            Return mXml.SelectText("SenderSystemInformation/UserLoginId", "")
        End Get
    End Property

    Public ReadOnly Property UserPassword As String
        Get
            Return mXml.SelectText("SenderSystemInformation/UserLoginPassword", "")
        End Get
    End Property

    ''' <summary>
    ''' The session action code is read directly under the request root element, not from a client
    ''' element.
    ''' </summary>
    Public ReadOnly Property ActionCode As String
        Get
            Return mXml.SelectText("EISSessionActionCode", "")
        End Get
    End Property

    ''' <summary>
    ''' Each client element under Messages/Message/EvveLio is wrapped on demand. Enumerating again,
    ''' as ProcessClient does with Clients.Count after its loop, re-reads the XML and creates new
    ''' wrappers, so per-wrapper state such as a generated Code is not carried over.
    ''' </summary>
    Public ReadOnly Property Clients As IEnumerable(Of clsSOClient)
        Get
            Dim xmlClients = mXml.SelectElements("Messages/Message/EvveLio/client")
            Return xmlClients.Select(Function(client) New clsSmartOfficeClientInner(Me, client))
        End Get
    End Property

    Public ReadOnly Property SingleClient As clsSOClient
        Get
            ' Gives the first client, or Nothing when the request has no client elements.
            Return Clients.FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' Processes the clients in request order and returns the reply document. Each client adds a
    ''' Message to the Messages body: either a success carrying its update details or an error built
    ''' by InsertClientError. An exception inside the update steps is caught and counted, and
    ''' processing moves on to the next client, so one bad record does not stop the ones after it.
    ''' </summary>
    Public Function ProcessClient() As XmlDocument

        Dim xmlResponse As New clsXmlDocument
        Dim xmlResponseMessageBody As New clsXmlDocument
        Dim xmlResponseMessageBodyOther As clsXmlDocument = Nothing
        Dim xmlRecordStatus As New clsXmlDocument
        Dim objSmartOfficeOptions As New clsWBSmartOfficeOptions
        ' Tracks the step under way. Each stage overwrites it before starting, so the catch block
        ' can report which stage failed for the client, for example "Error updating client record:
        ' ABC.".
        Dim lstrMessage = "Error setting client record"
        ' Counts clients that failed validation or threw during the update; the count is compared
        ' with the number of clients at the end to pick the overall status.
        Dim lintNoOfErrors As Integer
        Dim lintPrimaryContactID As Integer

        xmlResponse.NewElement("EISMessageResponse", "http://tempuri.org/")
        ' The reply header is built first, with a fresh UUID as MessageId and the current time in
        ' XSD date format.
        xmlResponse.DocumentElement.NewTextElement("MessageId", NewUuid())
        xmlResponse.DocumentElement.NewTextElement("MessageDateTime", XSDDateFormat(Now))

        With xmlResponse.DocumentElement.NewElement("SenderSystemInformation")
            .NewTextElement("SystemVendorName", gSystemOptions.BrokerName)
            .NewTextElement("VendorUniqueID", objSmartOfficeOptions.VendorID)
            .NewTextElement("VendorProductName", "EvveLio")
            .NewTextElement("VendorProductVersion", gSystemOptions.EvveLioVersion)
        End With
        ' SmartOfficeUrn turns the plain names into URNs, so "smartoffice" becomes
        ' "urn:eis:smartoffice".
        xmlResponse.DocumentElement.NewTextElement("SenderId", SmartOfficeUrn("evvelio"))
        xmlResponse.DocumentElement.NewTextElement("ReceiverId", SmartOfficeUrn("smartoffice"))

        ' Collects the Message elements for all clients; it is attached to the reply only after
        ' the loop, below the overall status.
        xmlResponseMessageBody.NewElement("Messages", "http://tempuri.org/")

        ' ######## Primary Loop for all client ########

        For Each client In Clients

            Dim objClientContact As clsContact
            ' Each client's Message reports only its own contacts.
            xmlResponseMessageBodyOther = Nothing

            ' Built from the incoming ClientID before any check. For an add the ID is 0; for an
            ' update, the loaded object's IsNew flag is what the check below uses to reject an ID
            ' that has no record.
            Dim objClient As New clsWBClient(client.ClientID)
            Dim lblnError = False
            Dim lenumActionType As ActionType

            ' A positive ClientID means update, and 0, including a missing ClientID, means add.
            If client.ClientID > 0 Then
                lenumActionType = ActionType.Update
            Else
                lenumActionType = ActionType.Add
            End If

            Select Case lenumActionType
                Case ActionType.Add
                    ' On add, the trimmed code (supplied, or generated by the Code property) must
                    ' not already belong to a client. A match writes an error Message and skips
                    ' this client.
                    If GetClientIDFromClientCode(client.Code.Trim) > 0 Then
                        InsertClientError(client.ExtSysClientCode, SmartOfficeError.Exception, "Client code already exists", xmlResponseMessageBody)
                        lblnError = True
                    End If
                Case ActionType.Update
                    If objClient.IsNew Then
                        InsertClientError(client.ExtSysClientCode, SmartOfficeError.Exception, "ClientID doesn't exists in EvveLio", xmlResponseMessageBody)
                        lblnError = True
                    End If
            End Select

            ' Validation failures go straight to the error count; only clients that passed are
            ' updated inside the Try.
            If Not lblnError Then
                Try
                    With objClient

                        lstrMessage = "Error updating client record: " & client.Code & "."

                        If lenumActionType = ActionType.Add Then
                            ' Code is set only when adding, so an update never changes an existing
                            ' client's code. Every text value is cut with Left to its column
                            ' length, and Left returns shorter strings unchanged: "Ab" with a
                            ' limit of 10 stays "Ab".
                            .Code = Left(client.Code, CLIENT_CODE_LENGTH)
                        End If
                        .Name = Left(client.Name, CLIENT_NAME_LENGTH)
                        .TradingName = Left(client.DoingBusinessAs, CLIENT_TRADING_NAME_LENGTH)
                        .ABN = Left(client.ABN, CLIENT_ABN_LENGTH)
                        .Telephone = Left(client.Telephone, CLIENT_TELEPHONE_LENGTH)
                        .Fax = Left(client.Fax, CLIENT_FAX_LENGTH)
                        .Email = Left(client.Email, CLIENT_EMAIL_LENGTH)
                        .WebAddress = Left(client.Web, CLIENT_WEBADDRESS_LENGTH)
                        ' For an add, the group lookup always runs, even with a blank code; for an
                        ' update, it runs only when a group code is sent, so an omitted value
                        ' keeps the stored group. The associate, account manager, Activity, ANZSIC
                        ' code, compliance type and ASIC type follow the same pattern.
                        If (lenumActionType = ActionType.Add) OrElse
                            ((lenumActionType = ActionType.Update) And Not String.IsNullOrEmpty(client.ClientGroup)) Then
                            .ClientGroupID = GetClientGroupIDFromCode(client.ClientGroup)
                        End If
                        If (lenumActionType = ActionType.Add) OrElse
                            ((lenumActionType = ActionType.Update) And Not String.IsNullOrEmpty(client.Associate)) Then
                            .AssociateID = GetAssociateIDFromCode(client.Associate)
                        End If
                        If (lenumActionType = ActionType.Add) OrElse
                           ((lenumActionType = ActionType.Update) And Not String.IsNullOrEmpty(client.AccountManager)) Then
                            .AccountManagerID = GetAccountManagerIDFromCode(client.AccountManager)
                        End If
                        ' Address parts are assigned on every add and update, with no HasValue or
                        ' blank check like the lookups above.
                        .PostalAddress.Address1 = Left(client.PostalAddress.Address1, CLIENT_ADDRESS1_LENGTH)
                        .PostalAddress.Address2 = Left(client.PostalAddress.Address2, CLIENT_ADDRESS2_LENGTH)
                        .PostalAddress.City = Left(client.PostalAddress.City, CLIENT_CITY_LENGTH)
                        .PostalAddress.Postcode = Left(client.PostalAddress.Postcode, CLIENT_POSTCODE_LENGTH)
                        .PostalAddress.State = Left(client.PostalAddress.State, CLIENT_STATE_LENGTH)

                        .StreetAddress.Address1 = Left(client.StreetAddress.Address1, CLIENT_ALTADDRESS1_LENGTH)
                        .StreetAddress.Address2 = Left(client.StreetAddress.Address2, CLIENT_ALTADDRESS2_LENGTH)
                        .StreetAddress.City = Left(client.StreetAddress.City, CLIENT_ALTCITY_LENGTH)
                        .StreetAddress.Postcode = Left(client.StreetAddress.Postcode, CLIENT_ALTPOSTCODE_LENGTH)
                        .StreetAddress.State = Left(client.StreetAddress.State, CLIENT_ALTSTATE_LENGTH)

                        If (lenumActionType = ActionType.Add) OrElse
                           ((lenumActionType = ActionType.Update) And client.HasValue("Activity")) Then
                            .Activity = client.Activity
                        End If
                        ' Archivable, marketing and the contact-by flags are assigned
                        ' unconditionally, so on an update their stored values are replaced
                        ' whether or not the request sent them.
                        .Archivable = client.Archivable
                        If (lenumActionType = ActionType.Add) OrElse
                            ((lenumActionType = ActionType.Update) And client.HasValue("ANZSICCode")) Then
                            .BusinessCodeID = client.AnzsicCode
                        End If
                        If (lenumActionType = ActionType.Add) OrElse
                            ((lenumActionType = ActionType.Update) And client.HasValue("ComplianceType")) Then
                            .ComplianceType = client.ComplianceType
                        End If
                        ' Set FSG dates (if the date doesn't already exist)
                        If Not String.IsNullOrEmpty(client.FSGDate) Then
                            ' On add, the FSG entry is simply added. On update, it is added when
                            ' the list is empty or when Contains finds no equal entry, so whether
                            ' a resent date and version counts as a duplicate is decided by how
                            ' clsCompliance is compared.
                            If lenumActionType = ActionType.Add Then
                                Dim objComp = New clsCompliance(strComplianceMode.FSG)
                                With objComp
                                    .ComplianceDate = GetNullableDate(True, client.FSGDate)
                                    .Version = client.FSGVersion
                                End With
                                .FsgDates.Add(objComp)
                            Else
                                Dim objComp = New clsCompliance(strComplianceMode.FSG)
                                With objComp
                                    .ComplianceDate = GetNullableDate(True, client.FSGDate)
                                    .Version = client.FSGVersion
                                End With

                                If .FsgDates.Count > 0 Then
                                    If Not .FsgDates.Contains(objComp) Then
                                        .FsgDates.Add(objComp)
                                    End If
                                Else
                                    .FsgDates.Add(objComp)
                                End If
                            End If
                        End If

                        ' Privacy dates follow the same rule as the FSG dates: always added on
                        ' add, and added on update only when Contains finds no equal entry.
                        If Not String.IsNullOrEmpty(client.PrivacyDate) Then
                            If lenumActionType = ActionType.Add Then
                                Dim objComp = New clsCompliance(strComplianceMode.Privacy)
                                With objComp
                                    .ComplianceDate = GetNullableDate(True, client.PrivacyDate)
                                    .Version = client.PrivacyVersion
                                End With
                                .PrivacyDates.Add(objComp)

                            Else
                                Dim objComp = New clsCompliance(strComplianceMode.Privacy)

                                With objComp
                                    .ComplianceDate = GetNullableDate(True, client.PrivacyDate)
                                    .Version = client.PrivacyVersion
                                End With
                                If .PrivacyDates.Count > 0 Then
                                    If Not .PrivacyDates.Contains(objComp) Then
                                        .PrivacyDates.Add(objComp)
                                    End If

                                Else
                                    .PrivacyDates.Add(objComp)
                                End If
                            End If
                        End If

                        ' GetNullableDate receives the matching Boolean flag together with the
                        ' date text, so each of these dates is tied to whether its flag was set.
                        .LOADate = GetNullableDate(client.LOALARQ, client.LOALARQDate)
                        .LOEDate = GetNullableDate(client.LOE, client.LOEDate)
                        If (lenumActionType = ActionType.Add) OrElse
                            ((lenumActionType = ActionType.Update) And client.HasValue("ASICType")) Then
                            .AsicType = client.ASICType
                        End If
                        .Marketing = client.MarketingMaterial
                        .ContactByTelephone = client.ContactByPhone

                        ' Contact detail text is trimmed and written only when non-blank, so an
                        ' empty value leaves the stored telephone, mail, email or SMS contact as
                        ' it was, while the matching flags are always written.
                        If Not String.IsNullOrEmpty(client.ContactByPhoneVal.Trim) Then .TelephoneContact = Left(client.ContactByPhoneVal.Trim, CLIENT_TELEPHONECONTACT_LENGTH)
                        .ContactByMail = client.ContactByMail

                        If Not String.IsNullOrEmpty(client.ContactByMailVal.Trim) Then .MailContact = Left(client.ContactByMailVal.Trim, CLIENT_MAILCONTACT_LENGTH)
                        .ContactByEmail = client.ContactByEmail

                        If Not String.IsNullOrEmpty(client.ContactByEmailVal.Trim) Then .EmailContact = Left(client.ContactByEmailVal.Trim, CLIENT_EMAILCONTACT_LENGTH)

                        .ContactBySms = client.ContactBySms
                        If Not String.IsNullOrEmpty(client.ContactBySmsVal.Trim) Then .SmsContact = Left(client.ContactBySmsVal.Trim, CLIENT_SMSCONTACT_LENGTH)

                        .BankAccount.BSBNumber = Left(client.BankBranchNumber, CLIENTBANKACCOUNT_BSBNUMBER_LENGTH)
                        .BankAccount.AccountNumber = Left(client.AccountNumber, CLIENTBANKACCOUNT_ACCOUNTNUMBER_LENGTH)
                        .BankAccount.AccountName = Left(client.AccountName, CLIENTBANKACCOUNT_ACCOUNTNAME_LENGTH)
                        ' The SmartOffice client reference is filled only when empty, so the first
                        ' reference stored for a client is kept on later updates; the reply's
                        ' UpdExtSysKey reads this stored value rather than the incoming one.
                        If String.IsNullOrEmpty(.SmartOfficeExternalReference.SmartOfficeClientReference) Then
                            .SmartOfficeExternalReference.SmartOfficeClientReference = Left(client.ExtSysClientCode, CLIENTSMARTOFFICE_SMARTOFFICECLIENTREF_LENGTH)
                        End If
                        .ElectronicDeliveryDate = GetNullableDate(client.ElectronicDeliveryDate IsNot Nothing, client.ElectronicDeliveryDate)

                        ' A ModifiedBy code that resolves to a known user is kept; otherwise the
                        ' code of the user identified by gUserID is recorded.
                        If GetUserIDFromCode(client.ModifiedBy) > 0 Then
                            .ModifiedBy = client.ModifiedBy
                        Else
                            .ModifiedBy = GetUserCodeFromID(gUserID)
                        End If

                        ' Contacts are saved against objClient.ClientID, so the client record is
                        ' written before any of them.
                        .Save()

                        ' A Contacts element is built only when the request lists contacts. Each
                        ' contact adds one Contact entry that reports the stored ID, the
                        ' SmartOffice contact ID and whether the contact was added, updated or not
                        ' found.
                        If client.ClientContacts.Count > 0 Then
                            xmlResponseMessageBodyOther = New clsXmlDocument
                            xmlResponseMessageBodyOther.NewElement("Contacts")
                            For Each clientContact In client.ClientContacts


                                lstrMessage = "Error updating client contact record: " & clientContact.FirstName & " " & clientContact.Surname & "."
                                Dim lblnAdded As Boolean
                                ' A positive ContactID is looked up among this client's existing
                                ' contacts and may give Nothing; otherwise a new contact is
                                ' created.
                                If clientContact.ContactID > 0 Then
                                    objClientContact = objClient.Contacts.ItemByID(clientContact.ContactID)
                                    lblnAdded = False
                                Else
                                    ' GetNewID supplies the new contact's ID up front, and
                                    ' lblnAdded makes the reply say "Added" instead of "Updated".
                                    objClientContact = New clsContact(GetNewID, Nothing)
                                    lblnAdded = True
                                End If

                                If objClientContact IsNot Nothing Then
                                    With objClientContact
                                        .FirstName = Left(clientContact.FirstName, CLIENTCONTACT_FIRSTNAME_LENGTH)
                                        ' LastName is left untouched when first name and surname
                                        ' match after trimming, so "Acme" with "Acme " sets only
                                        ' the first name.
                                        If clientContact.FirstName.Trim <> clientContact.Surname.Trim Then .LastName = Left(clientContact.Surname, CLIENTCONTACT_LASTNAME_LENGTH)

                                        .Title = Left(clientContact.Salutation, CLIENTCONTACT_TITLE_LENGTH)
                                        .JobTitle = Left(clientContact.Position, CLIENTCONTACT_JOBTITLE_LENGTH)
                                        .DateOfBirth = GetNullableDate(Not String.IsNullOrEmpty(clientContact.DateOfBirth), clientContact.DateOfBirth)
                                        .Telephone = Left(clientContact.PhoneNo, CLIENTCONTACT_TELEPHONE_LENGTH)
                                        .Fax = Left(clientContact.FaxNo, CLIENTCONTACT_FAX_LENGTH)
                                        .Mobile = Left(clientContact.MobileNo, CLIENTCONTACT_MOBILE_LENGTH)
                                        .Email = Left(clientContact.EmailAddress, CLIENTCONTACT_EMAIL_LENGTH)
                                        If String.IsNullOrEmpty(.SmartOfficeContactReference.SmartOfficeContactReference) Then
                                            ' The SmartOffice contact reference is set only while
                                            ' it is still empty, and it is cut to 50 characters.
                                            .SmartOfficeContactReference.SmartOfficeContactReference = Left(clientContact.SOContactID, 50)
                                        End If

                                        ' A primary contact gets SortOrder 1; other contacts keep
                                        ' whatever sort order they already had.
                                        If clientContact.PrimaryContact Then
                                            .SortOrder = 1
                                        End If

                                        .Save(objClient.ClientID)

                                        ' After saving, the primary contact's ID is written to the
                                        ' client row and kept in lintPrimaryContactID. The
                                        ' re-ordering step below uses it to tell the primary
                                        ' contact apart from others that also hold SortOrder 1.
                                        If clientContact.PrimaryContact Then
                                            ExecuteSql("UPDATE Client SET PrimaryContactID = " & objClientContact.ContactID & " WHERE ClientID = " & objClient.ClientID)
                                            lintPrimaryContactID = .ContactID
                                        End If

                                    End With
                                    With xmlResponseMessageBodyOther.DocumentElement.NewElement("Contact")
                                        .NewTextElement("ClientContactID", CStr(objClientContact.ContactID))
                                        .NewTextElement("SOContactID", clientContact.SOContactID)
                                        .NewTextElement("Desc", If(lblnAdded = False, "Individual Contact Updated", "Individual Contact Added"))
                                    End With
                                Else
                                    ' An unknown ContactID is echoed back with the incoming ID,
                                    ' and no record is changed for it.
                                    With xmlResponseMessageBodyOther.DocumentElement.NewElement("Contact")
                                        .NewTextElement("ClientContactID", CStr(clientContact.ContactID))
                                        .NewTextElement("SOContactID", clientContact.SOContactID)
                                        .NewTextElement("Desc", "Individual Contact does not exists in EvveLio")
                                    End With
                                End If
                            Next clientContact

                        End If

                        ' Deletion runs only on updates, and only when the database holds more
                        ' contacts than the request sent. Each stored contact whose SmartOffice
                        ' reference ID matches no incoming ContactID is removed from
                        ' SmartOfficeClientContact and then from ClientContact. For example, with
                        ' 3 stored contacts and 2 sent (IDs 11 and 12), the stored contact whose
                        ' reference ID is neither 11 nor 12 is removed.
                        If lenumActionType <> ActionType.Add AndAlso
                            objClient.Contacts.Count > client.ClientContacts.Count Then
                            lstrMessage = "Error deleting client contact records"

                            For Each objClientContact In objClient.Contacts
                                If Not client.ClientContacts.Any(Function(soContact) soContact.ContactID = objClientContact.SmartOfficeContactReference.ClientContactID) Then
                                    ExecuteSql("DELETE FROM SmartOfficeClientContact WHERE ClientContactID = " & objClientContact.SmartOfficeContactReference.ClientContactID)
                                    ExecuteSql("DELETE FROM ClientContact WHERE ClientContactID = " & objClientContact.SmartOfficeContactReference.ClientContactID)
                                End If
                            Next objClientContact
                        End If

                        ' Every contact of this client still at SortOrder 1, other than the one
                        ' whose ID is in lintPrimaryContactID, is moved past the client's highest
                        ' sort order. With A at 1, B at 1 as primary and C at 2, A is moved to 3.
                        lstrMessage = "Error re-ordering old primary contact"
                        With OpenReadOnly("SELECT ClientContactID " &
                        "FROM ClientContact " &
                        "WHERE ClientID = " & objClient.ClientID & " AND " &
                        "SortOrder = 1")
                            Do Until .EOF
                                If .IntegerField("ClientContactID") <> lintPrimaryContactID Then
                                    ' Assign a new sort order > 1 to all duplicate contacts
                                    ExecuteSql("UPDATE ClientContact " &
                                                "SET SortOrder = " & GetMaxSortOrder("ClientContact", "ClientID", objClient.ClientID) + 1 & " " &
                                                "WHERE ClientContactID = " & .IntegerField("ClientContactID"))
                                End If
                                .MoveNext()
                            Loop
                        End With

                    End With

                    lstrMessage = "Error setting client message body"
                    ' The success Message is appended only after all database steps for the client
                    ' have finished, so an exception earlier leaves only the error Message written
                    ' by the catch block.
                    With xmlResponseMessageBody.DocumentElement.NewElement("Message")

                        ' BEGIN new MessageStatus element
                        With .NewElement("MessageStatus")
                            .NewTextElement("MessageStatusCode", CStr(SmartOfficeError.Success))
                            .NewTextElement("MessageStatusDescription", GetSOStatusDescriptionFromCode(SmartOfficeError.Success))
                        End With
                        ' END of new MessageStatus element

                        With .NewElement("MessageBody")
                            With .NewElement("Update")


                                ' UpdExtSysKey carries the stored SmartOffice reference, and
                                ' UpdDesc tells an update apart from a new client.
                                .NewTextElement("UpdExtSysKey", objClient.SmartOfficeExternalReference.SmartOfficeClientReference)
                                .NewTextElement("UpdExtSysRef", "SmartOffice")
                                .NewTextElement("UpdClientId", CStr(objClient.ClientID))
                                .NewTextElement("UpdCode", "Client")
                                .NewTextElement("UpdDesc", If(lenumActionType <> ActionType.Add, "Client Updated", "New Client Added"))

                                ' The Contacts element is copied in only when this client sent
                                ' contacts.
                                If xmlResponseMessageBodyOther IsNot Nothing Then
                                    .InsertElement(xmlResponseMessageBodyOther.DocumentElement)
                                End If

                            End With
                        End With
                    End With
                Catch ex As Exception
                    ' The error Message joins the current step text and the exception message with
                    ' " -- ", and the client counts as failed.
                    InsertClientError(client.ExtSysClientCode, SmartOfficeError.Exception, lstrMessage, xmlResponseMessageBody, ex.Message)
                    lintNoOfErrors += 1
                End Try
            Else
                ' Clients rejected by the add or update check are counted here; their error
                ' Message was already written.
                lintNoOfErrors += 1
            End If

        Next client

        ' No errors gives Success, every client failing gives Exception, and anything in between
        ' gives PartialSuccess, so 3 clients with 1 failure report PartialSuccess. A request with
        ' no clients has 0 errors and reports Success. Clients.Count enumerates the XML again to
        ' get the total.
        If lintNoOfErrors = 0 Then
            InsertStatus(SmartOfficeError.Success, xmlRecordStatus)
        ElseIf lintNoOfErrors = Clients.Count Then
            InsertStatus(SmartOfficeError.Exception, xmlRecordStatus)
        Else
            InsertStatus(SmartOfficeError.PartialSuccess, xmlRecordStatus)
        End If

        ' The overall status is inserted before the Messages body, and the underlying XmlDocument
        ' is returned.
        xmlResponse.DocumentElement.InsertElement(xmlRecordStatus.DocumentElement)
        xmlResponse.DocumentElement.InsertElement(xmlResponseMessageBody.DocumentElement)
        Return xmlResponse.Document

    End Function

    ''' <summary>
    ''' Creates a MessageStatus element in the given document; ProcessClient passes an empty
    ''' document and then inserts its root into the reply.
    ''' </summary>
    Public Shared Sub InsertStatus(errorCode As SmartOfficeError, xml As clsXmlDocument)

        With xml.NewElement("MessageStatus", "http://tempuri.org/")
            .NewTextElement("MessageStatusCode", CStr(errorCode))
            .NewTextElement("MessageStatusDescription", GetSOStatusDescriptionFromCode(errorCode))
        End With

    End Sub
    ''' <summary>
    ''' Appends a failure Message to the Messages body, holding the status code and its description,
    ''' a fixed extended status code of 2, the client's external code as ObjectID, and the
    ''' description. Exception text, when given, is added after " -- "; without it, "Client code
    ''' already exists" stays as is. An empty MessageBody is added so the failure Message has the
    ''' same child elements as a success.
    ''' </summary>
    Public Shared Sub InsertClientError(SOClientID As String, errorCode As SmartOfficeError, description As String, xml As clsXmlDocument, Optional errorMessage As String = "")
        Dim lstrDescription As String = description
        If Not String.IsNullOrEmpty(errorMessage) Then
            lstrDescription = lstrDescription & " -- " & errorMessage
        End If
        With xml.DocumentElement.NewElement("Message")
            With .NewElement("MessageStatus")
                .NewTextElement("MessageStatusCode", CStr(errorCode))
                .NewTextElement("MessageStatusDescription", GetSOStatusDescriptionFromCode(errorCode))
                .NewTextElement("ExtendedStatusCode", "2")
                .NewTextElement("ObjectID", SOClientID)
                .NewTextElement("ExtendedStatusDescription", lstrDescription)
            End With
            .NewElement("MessageBody")
        End With
    End Sub

    ''' <summary>
    ''' Only Success, PartialSuccess and Exception have their own descriptions; any other code reads "Error".
    ''' </summary>
    Public Shared ReadOnly Property GetSOStatusDescriptionFromCode(code As Integer) As String
        Get
            Select Case code
                Case SmartOfficeError.Success
                    Return "Success"
                Case SmartOfficeError.PartialSuccess
                    Return "Partial Success"
                Case SmartOfficeError.Exception
                    Return "Exception"
                Case Else
                    Return "Error"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Colons are counted in the input. No colon gives "urn:eis:" plus the lower-cased text, so
    ''' "evvelio" becomes "urn:eis:evvelio". One colon gets "urn:" added, so "eis:x" becomes
    ''' "urn:eis:x". Two or more are returned lower-cased and otherwise unchanged.
    ''' </summary>
    Public Shared Function SmartOfficeUrn(text As String) As String
        Dim lstrAnswer As String = text.ToLowerInvariant
        Dim lintPos = text.IndexOf(":"c)
        If lintPos = -1 Then
            Return "urn:eis:" & lstrAnswer
        End If

        ' A second search, starting just past the first colon, tells one colon apart from two or
        ' more; colons after the second are never looked for.
        lintPos = text.IndexOf(":"c, lintPos + 1)

        If lintPos = -1 Then
            Return "urn:" & lstrAnswer
        End If
        Return lstrAnswer

    End Function

End Class
