Public Class clsWBClient

    ''' <summary>
    ''' Stays True until a Client row is found by the constructor or Save runs, and decides both the
    ''' ID allocation in Save and which default columns Commit fills.
    ''' </summary>
    Private mIsNew As Boolean = True
    Private mIsDirty As Boolean
    Public ReadOnly Property IsNew As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    ''' <summary>
    ''' Only the scalar fields and the two addresses count here; contacts, bank account, compliance
    ''' dates and the SmartOffice reference are not consulted.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            ' The addresses change through their own objects, so they are compared with the
            ' addresses as loaded or last saved.
            Return mIsDirty OrElse Not mPostalAddress.IsSamePlaceAs(mOriginalPostalAddress) OrElse Not mStreetAddress.IsSamePlaceAs(mOriginalStreetAddress)
        End Get
    End Property

    Public Sub New(Optional clientID As Integer = 0)

        ' Zero or a negative ID gives an empty new client with the field defaults below, such as
        ' Active and Marketing on.
        If clientID <= 0 Then Return

        ' Must be set before the query because ClientSQL builds its WHERE clause from mClientID.
        mClientID = clientID

        Using rec = OpenReadOnly(ClientSQL)
            ' With no matching row the object stays new but keeps the requested ID; Save then
            ' replaces it with a freshly allocated one.
            If rec.EOF Then Return

            mClientID = rec.IntegerField("ClientID")
            mAssociateID = rec.IntegerField("SubInterID")
            mAccountManagerID = rec.IntegerField("AccountManagerID")
            mClientGroupID = rec.IntegerField("ClientGroupID")
            mCode = rec.StringField("Code")
            mName = rec.StringField("Name")
            mPostalAddress.Address1 = rec.StringField("Address1")
            mPostalAddress.Address2 = rec.StringField("Address2")
            mPostalAddress.City = rec.StringField("City")
            mPostalAddress.State = rec.StringField("State")
            mPostalAddress.Postcode = rec.StringField("PostCode")
            mPostalAddress.Country = rec.StringField("Country")
            mStreetAddress.Address1 = rec.StringField("AltAddress1")
            mStreetAddress.Address2 = rec.StringField("AltAddress2")
            mStreetAddress.City = rec.StringField("AltCity")
            mStreetAddress.State = rec.StringField("AltState")
            mStreetAddress.Postcode = rec.StringField("AltPostCode")
            mStreetAddress.Country = rec.StringField("AltCountry")
            mTelephone = rec.StringField("Telephone")
            mFax = rec.StringField("Fax")
            mEmail = rec.StringField("Email")
            mWebAddress = rec.StringField("WebAddress")
            mTradingName = rec.StringField("RegisteredName")
            mABN = rec.StringField("ABN")
            mMarketing = rec.BooleanField("Marketing")
            mCrossRefClientID = rec.IntegerField("CrossRefClientID")
            ' The stored integer becomes the EntityActivity value directly, so the column must
            ' hold one of that enum's values.
            mActivity = rec.IntegerField("Activity")
            mArchivable = rec.BooleanField("Archivable")
            mBusinessCodeID = rec.IntegerField("BusinessCodeID")
            mComplianceType = rec.IntegerField("FSRAType")
            mLOADate = rec.NullableDateField("LOADate")
            mLOEDate = rec.NullableDateField("LOEDate")
            mAsicType = rec.IntegerField("ASICType")

            mContactByTelephone = rec.BooleanField("ContactByTelephone")
            mTelephoneContact = rec.StringField("TelephoneContact")
            mContactByMail = rec.BooleanField("ContactByMail")
            mMailContact = rec.StringField("MailContact")
            mContactByEmail = rec.BooleanField("ContactByEmail")
            mEmailContact = rec.StringField("EmailContact")
            mContactBySms = rec.BooleanField("ContactBySMS")
            mSmsContact = rec.StringField("ContactSMS")
            mElectronicDeliveryDate = rec.NullableDateField("ElectronicDeliveryDate")
            mExternalClientID = rec.IntegerField("ExternalClientID")
            ' Kept only so the Contacts getter can override the default primary contact when the
            ' list is first loaded.
            mPrimaryContactID = rec.NullableIntegerField("PrimaryContactID")
            mUnallocatedCash = rec.CurrencyField("UnallocatedCash")
            mUpdateQlikSense = rec.BooleanField("UpdateQlikSense")

            ' This snapshot is taken only after a successful load; for a new client the originals
            ' stay at their defaults, and WriteClientLog compares against them only on amendments.
            mIsNew = False
            mOriginalComplianceType = mComplianceType
            mOriginalAccountManagerID = mAccountManagerID
            mOriginalAssociateID = mAssociateID
            mOriginalPostalAddress.CopyDataFrom(mPostalAddress)
            mOriginalStreetAddress.CopyDataFrom(mStreetAddress)
        End Using

    End Sub

    Private ReadOnly Property ClientSQL As String
        Get
            ' Read afresh on every use, so after Save allocates a new ID, Commit looks up that ID,
            ' finds no row and adds one.
            Return "SELECT * FROM Client WHERE ClientID = " & mClientID
        End Get
    End Property

#Region "Clients"

    Private mClientID As Integer
    Public ReadOnly Property ClientID As Integer
        Get
            Return mClientID
        End Get
    End Property

    Private mCode As String = ""
    Public Overridable Property Code As String
        Get
            Return mCode
        End Get
        Set(ByVal value As String)
            ' The value is uppercased before the comparison, so setting "abc" over a stored "ABC"
            ' leaves the client unchanged and not dirty.
            value = UCase(value)
            If mCode = value Then Return
            mCode = value
            mIsDirty = True
        End Set
    End Property

    Private mName As String = ""
    Public Property Name As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            ' As in every setter here, an equal value returns early so the dirty flag only rises
            ' on a real change. VB string equality treats Nothing and "" as equal, so assigning
            ' Nothing to an empty name does nothing.
            If mName = value Then Return
            mName = value
            mIsDirty = True
        End Set
    End Property
    Private mTradingName As String = ""
    Public Property TradingName As String
        Get
            Return mTradingName
        End Get
        Set(ByVal value As String)
            If mTradingName = value Then Return
            mTradingName = value
            mIsDirty = True
        End Set
    End Property
    Private mABN As String = ""
    Public Overridable Property ABN As String
        Get
            Return mABN
        End Get
        Set(ByVal value As String)
            If mABN = value Then Return
            mABN = value
            mIsDirty = True
        End Set
    End Property

    Private mTelephone As String = ""
    Public Overridable Property Telephone As String
        Get
            Return mTelephone
        End Get
        Set(ByVal value As String)
            If mTelephone = value Then Return
            mTelephone = value
            mIsDirty = True
        End Set
    End Property

    Private mExternalClientID As Integer
    ''' <summary>
    ''' Assigned only from the loaded row or, for a new client, by Save; callers cannot change it.
    ''' </summary>
    Public ReadOnly Property ExternalClientID As Integer
        Get
            Return mExternalClientID
        End Get
    End Property

    Private mFax As String = ""
    Public Overridable Property Fax As String
        Get
            Return mFax
        End Get
        Set(ByVal value As String)
            If mFax = value Then Return
            mFax = value
            mIsDirty = True
        End Set
    End Property

    Private mEmail As String = ""
    Public Property Email As String
        Get
            Return mEmail
        End Get
        Set(ByVal value As String)
            If mEmail = value Then Return
            mEmail = value
            mIsDirty = True
        End Set
    End Property

    Private mWebAddress As String = ""
    Public Overridable Property WebAddress As String
        Get
            Return mWebAddress
        End Get
        Set(ByVal value As String)
            If mWebAddress = value Then Return
            mWebAddress = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "Types"

    Private mClientGroupID As Integer
    Public Property ClientGroupID As Integer
        Get
            Return mClientGroupID
        End Get
        Set(ByVal value As Integer)
            If mClientGroupID = value Then Return
            mClientGroupID = value
            mIsDirty = True
        End Set
    End Property

    Private mAccountManagerID As Integer
    Public Property AccountManagerID As Integer
        Get
            Return mAccountManagerID
        End Get
        Set(ByVal value As Integer)
            If mAccountManagerID = value Then Return
            mAccountManagerID = value
            mIsDirty = True
        End Set
    End Property

    Private mAssociateID As Integer
    Public Property AssociateID As Integer
        Get
            Return mAssociateID
        End Get
        Set(ByVal value As Integer)
            If mAssociateID = value Then Return
            mAssociateID = value
            mIsDirty = True
        End Set
    End Property

    Private mCrossRefClientID As Integer
    Public Property CrossRefClientID As Integer
        Get
            Return mCrossRefClientID
        End Get
        Set(ByVal value As Integer)
            If mCrossRefClientID = value Then Return
            mCrossRefClientID = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "Address"

    Private mPostalAddress As New clsWBAddress
    ''' <summary>
    ''' Callers edit the returned object in place, which never touches mIsDirty; that is why IsDirty
    ''' compares the address with mOriginalPostalAddress instead.
    ''' </summary>
    Public ReadOnly Property PostalAddress As clsWBAddress
        Get
            Return mPostalAddress
        End Get
    End Property

    Private mStreetAddress As New clsWBAddress
    Public Overridable ReadOnly Property StreetAddress As clsWBAddress
        Get
            Return mStreetAddress
        End Get
    End Property

#End Region

#Region "Status"

    ''' <summary>
    ''' New clients start Active; a loaded client takes whatever the Activity column holds.
    ''' </summary>
    Private mActivity As EntityActivity = EntityActivity.Active
    Public Overridable Property Activity As EntityActivity
        Get
            Return mActivity
        End Get
        Set(ByVal value As EntityActivity)
            If mActivity = value Then Return
            mActivity = value
            mIsDirty = True
        End Set
    End Property

    Private mArchivable As Boolean
    Public Property Archivable As Boolean
        Get
            Return mArchivable
        End Get
        Set(ByVal value As Boolean)
            If mArchivable = value Then Return
            mArchivable = value
            mIsDirty = True
        End Set
    End Property

    Private mBusinessCodeID As Integer = 0
    Public Property BusinessCodeID As Integer
        Get
            Return mBusinessCodeID
        End Get
        Set(ByVal value As Integer)
            If mBusinessCodeID = value Then Return
            mBusinessCodeID = value
            mIsDirty = True
        End Set
    End Property

    Private mComplianceType As Compliance
    Public Property ComplianceType As Compliance
        Get
            Return mComplianceType
        End Get
        Set(ByVal value As Compliance)
            If mComplianceType = value Then Return
            mComplianceType = value
            mIsDirty = True
        End Set
    End Property
    Public ReadOnly Property FundMLComplianceCode As String
        Get
            ' Worked out from the current compliance type on each read, so it follows any change
            ' without being stored.
            Return GetFundMLComplianceCode(mComplianceType)
        End Get
    End Property

    ''' <summary>
    ''' Contacts is evaluated first, so mContacts already exists when PrimaryID is read. The result
    ''' is Nothing when there is no primary or no contact has that ID.
    ''' </summary>
    Public Function GetPrimaryContact() As clsContact
        Return If(Contacts.PrimaryID.HasValue, mContacts.ItemByID(mContacts.PrimaryID.Value), Nothing)
    End Function

#End Region

#Region "Compliance"

    Private mFsgDates As clsCompliances
    Public Property FsgDates As clsCompliances
        Get
            ' Built with whatever mClientID is at first read, 0 for an unsaved client; Save passes
            ' the real ID to the collection's Save afterwards.
            If mFsgDates Is Nothing Then mFsgDates = New clsCompliances(strComplianceMode.FSG, mClientID)
            Return mFsgDates
        End Get
        Set(value As clsCompliances)
            mFsgDates = value
        End Set
    End Property

    Private mPrivacyDates As clsCompliances
    Public Property PrivacyDates As clsCompliances
        Get
            If mPrivacyDates Is Nothing Then mPrivacyDates = New clsCompliances(strComplianceMode.Privacy, mClientID)
            Return mPrivacyDates
        End Get
        Set(value As clsCompliances)
            mPrivacyDates = value
        End Set
    End Property

    Private mSmartOfficeClient As clsWBSmartOfficeClient
    Public Property SmartOfficeExternalReference As clsWBSmartOfficeClient
        Get
            ' Save stamps ClientID on this object before saving it, so one built while the client
            ' was new still gets the allocated ID.
            If mSmartOfficeClient Is Nothing Then mSmartOfficeClient = New clsWBSmartOfficeClient(mClientID)
            Return mSmartOfficeClient
        End Get
        Set(value As clsWBSmartOfficeClient)
            mSmartOfficeClient = value
        End Set
    End Property

#End Region

#Region "LoaLoe"

    Private mLOADate As Date?
    Public Property LOADate As Date?
        Get
            Return mLOADate
        End Get
        Set(ByVal value As Date?)
            ' Shared Equals treats two empty dates as equal and an empty date as different from
            ' any set one, so clearing a set date marks the client dirty.
            If Equals(mLOADate, value) Then Return
            mLOADate = value
            mIsDirty = True
        End Set
    End Property

    Private mLOEDate As Date?
    Public Property LOEDate As Date?
        Get
            Return mLOEDate
        End Get
        Set(ByVal value As Date?)
            If Equals(mLOEDate, value) Then Return
            mLOEDate = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "ElectronicDelivery"

    Private mElectronicDeliveryDate As Date?
    Public Property ElectronicDeliveryDate As Date?
        Get
            Return mElectronicDeliveryDate
        End Get
        Set(value As Date?)
            If Equals(mElectronicDeliveryDate, value) Then Return
            mElectronicDeliveryDate = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "Asic"

    Private mAsicType As ASIC
    Public Property AsicType As ASIC
        Get
            Return mAsicType
        End Get
        Set(ByVal value As ASIC)
            If mAsicType = value Then Return
            mAsicType = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "Contact"

    Private mContactByTelephone As Boolean
    Public Property ContactByTelephone As Boolean
        Get
            Return mContactByTelephone
        End Get
        Set(ByVal value As Boolean)
            If mContactByTelephone = value Then Return
            mContactByTelephone = value
            mIsDirty = True
        End Set
    End Property

    Private mTelephoneContact As String = ""
    Public Property TelephoneContact As String
        Get
            Return mTelephoneContact
        End Get
        Set(ByVal value As String)
            If mTelephoneContact = value Then Return
            mTelephoneContact = value
            mIsDirty = True
        End Set
    End Property

    Private mContactByMail As Boolean
    Public Property ContactByMail As Boolean
        Get
            Return mContactByMail
        End Get
        Set(ByVal value As Boolean)
            If mContactByMail = value Then Return
            mContactByMail = value
            mIsDirty = True
        End Set
    End Property

    Private mMailContact As String = ""
    Public Property MailContact As String
        Get
            Return mMailContact
        End Get
        Set(ByVal value As String)
            If mMailContact = value Then Return
            mMailContact = value
            mIsDirty = True
        End Set
    End Property

    Private mContactByEmail As Boolean
    Public Property ContactByEmail As Boolean
        Get
            Return mContactByEmail
        End Get
        Set(ByVal value As Boolean)
            If mContactByEmail = value Then Return
            mContactByEmail = value
            mIsDirty = True
        End Set
    End Property

    Private mEmailContact As String = ""
    Public Property EmailContact As String
        Get
            Return mEmailContact
        End Get
        Set(ByVal value As String)
            If mEmailContact = value Then Return
            mEmailContact = value
            mIsDirty = True
        End Set
    End Property

    Private mSmsContact As String = ""
    Public Property SmsContact As String
        Get
            Return mSmsContact
        End Get
        Set(ByVal value As String)
            If mSmsContact = value Then Return
            mSmsContact = value
            mIsDirty = True
        End Set
    End Property

    Private mContactBySms As Boolean
    Public Property ContactBySms As Boolean
        Get
            Return mContactBySms
        End Get
        Set(ByVal value As Boolean)
            If mContactBySms = value Then Return
            mContactBySms = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "ModifiedBy"

    Private mModifiedBy As String = ""
    ''' <summary>
    ''' Not loaded from the row, so it starts empty on every instance; set it before Save, as Commit
    ''' writes it to Username and WriteToLog turns it into the audit user ID.
    ''' </summary>
    Public Property ModifiedBy As String
        Get
            Return mModifiedBy
        End Get
        Set(ByVal value As String)
            If mModifiedBy = value Then Return
            mModifiedBy = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "BankAccount"

    Private mBankAccount As clsBankAccount
    Public ReadOnly Property BankAccount As clsBankAccount
        Get
            ' Only built on first read; Save saves it only if it exists, after setting its
            ' BankAccountID to the client ID.
            If mBankAccount Is Nothing Then mBankAccount = New clsBankAccount(mClientID)
            Return mBankAccount
        End Get
    End Property

#End Region

#Region "Marketing"

    ''' <summary>
    ''' New clients default to accepting marketing; a loaded client takes the stored value.
    ''' </summary>
    Private mMarketing As Boolean = True
    Public Property Marketing As Boolean
        Get
            Return mMarketing
        End Get
        Set(ByVal value As Boolean)
            If mMarketing = value Then Return
            mMarketing = value
            mIsDirty = True
        End Set
    End Property

#End Region

#Region "Contacts"

    Private mPrimaryContactID? As Integer
    Private mContacts As clsContacts
    Public ReadOnly Property Contacts As clsContacts
        Get
            If mContacts Is Nothing Then
                ' Loaded with the client ID at first read; for an unsaved client that is 0, which
                ' gives an empty list. Where the stored primary differs from the first contact in
                ' sort order, setting it here marks the contacts collection dirty.
                mContacts = New clsContacts(mClientID)
                ' The stored primary contact, where there is one, replaces the first in order.
                If mPrimaryContactID.HasValue Then mContacts.PrimaryID = mPrimaryContactID
            End If
            Return mContacts
        End Get
    End Property

#End Region

#Region "Account"

    Private mUnallocatedCash As Decimal = 0
    ''' <summary>
    ''' Never changed by this class; Commit writes 0 to the column only when adding a new row.
    ''' </summary>
    Public ReadOnly Property UnallocatedCash As Decimal
        Get
            Return mUnallocatedCash
        End Get
    End Property

    Public Sub Save()
        ' A copy of the new-client state taken before anything is saved; mIsNew itself is only
        ' cleared at the end, so WriteClientLog still sees it.
        Dim wasNew = mIsNew

        ' IDs are allocated first so that every related object and the row itself are saved under
        ' the new client ID.
        If mIsNew Then
            mClientID = GetNextSequenceNumber(SequenceNumber.Client)
            mExternalClientID = GetNextExternalClientID()
        End If

        ' Related objects that were never read are Nothing here and are skipped, so only ones a
        ' caller touched get saved.
        If mBankAccount IsNot Nothing Then
            With mBankAccount
                .BankAccountID = mClientID
                .Save()
            End With
        End If

        ' These saves run whether or not the client itself changed; only Commit and the audit
        ' entries depend on the check below.
        If mFsgDates IsNot Nothing Then mFsgDates.Save(mClientID)
        If mPrivacyDates IsNot Nothing Then mPrivacyDates.Save(mClientID)

        If mSmartOfficeClient IsNot Nothing Then
            mSmartOfficeClient.ClientID = mClientID
            mSmartOfficeClient.Save()
        End If

        ' A new client is always written even if no property was set; an unchanged loaded client
        ' skips both the row write and the log.
        If wasNew Or IsDirty Then
            If IsRegisteredForQlikSense Then
                ' Setting the flag here, before Commit, puts it into the row being written, and
                ' the setter also marks the client dirty.
                Me.UpdateQlikSense = True
            End If
            Commit()
            WriteClientLog()
        End If

        ' A saved client is neither new nor changed, so saving it again adds no second row.
        mIsNew = False
        mIsDirty = False
        ' Refreshing the address baselines makes IsDirty False until the next edit; the
        ' compliance, account manager and associate baselines are not refreshed here.
        mOriginalPostalAddress.CopyDataFrom(mPostalAddress)
        mOriginalStreetAddress.CopyDataFrom(mStreetAddress)
    End Sub

    Private Sub WriteClientLog()
        ' Runs before Save clears mIsNew, so the first save of a new client logs "New" rather than
        ' "Amend".
        If mIsNew Then
            WriteToLog(AuditLog.Client, "Client", "New", mClientID)
        Else
            ' An amendment gets one general entry, plus one per changed compliance type, account
            ' manager or associate, with the old value's description in the field column. For
            ' example, moving the account manager from 3 to 5 logs the abbreviation for 3.
            WriteToLog(AuditLog.Client, "Client", "Amend", mClientID)
            If mOriginalComplianceType <> mComplianceType Then WriteToLog(AuditLog.FSRAType, "Client", GetComplianceTypeDescriptionFromType(mOriginalComplianceType), mClientID)
            If mOriginalAccountManagerID <> mAccountManagerID Then WriteToLog(AuditLog.Client, "Client", GetAccountManagerAbbrevFromID(mOriginalAccountManagerID), mClientID)
            If mOriginalAssociateID <> mAssociateID Then WriteToLog(AuditLog.Client, "Client", GetAssociateAbbrevFromID(mOriginalAssociateID), mClientID)
        End If
    End Sub

    Private Sub WriteToLog(typeID As AuditLog, table As String, field As String, parentID As Integer)
        Try

            ' Asks for LogID -1 to get a writable recordset that is expected to be empty, and adds
            ' the new entry to it.
            Using rec = OpenReadWrite("SELECT * FROM AuditLog WHERE LogID = -1")
                With rec
                    ' If a row with that ID does come back, nothing is written; leaving the Using
                    ' still disposes the recordset.
                    If Not .EOF Then Exit Sub

                    .AddNew()

                    ' Looked up from ModifiedBy at write time, so an empty ModifiedBy gives
                    ' whatever user ID that lookup returns for it.
                    .IntegerField("UserID") = GetUserIDFromCode(mModifiedBy)
                    .DateField("TimeLoaded") = Now()
                    .IntegerField("TypeID") = typeID
                    .StringField("TableName") = table
                    .StringField("FieldName") = field
                    .IntegerField("ParentID") = parentID
                    .Update()

                End With
            End Using
        Catch ex As Exception
            'logging failures are ignored
        End Try
    End Sub

    ''' <summary>
    ''' Compliance starts as Unknown and the IDs as 0 until a load fills them; only WriteClientLog
    ''' reads these three.
    ''' </summary>
    Private mOriginalComplianceType As Compliance = Compliance.Unknown
    Private mOriginalAccountManagerID As Integer
    Private mOriginalAssociateID As Integer
    Private ReadOnly mOriginalPostalAddress As New clsWBAddress
    Private ReadOnly mOriginalStreetAddress As New clsWBAddress

    ''' <summary>
    ''' Writes every field to the row for mClientID, updating it in place or adding it when missing.
    ''' Called alone, it neither allocates an ID nor clears the change tracking; Save does both
    ''' around it.
    ''' </summary>
    Public Sub Commit()

        Using rec = OpenReadWrite(ClientSQL)

            With rec
                ' When the row already exists, AddNew is skipped and the same assignments
                ' overwrite the current row.
                If .EOF Then .AddNew()
                .IntegerField("ClientID") = mClientID
                .IntegerField("SubInterID") = mAssociateID
                .IntegerField("AccountManagerID") = mAccountManagerID
                .IntegerField("ClientGroupID") = mClientGroupID
                .StringField("Code") = mCode
                .StringField("Name") = mName
                .StringField("Address1") = mPostalAddress.Address1
                .StringField("Address2") = mPostalAddress.Address2
                .StringField("City") = mPostalAddress.City
                .StringField("State") = mPostalAddress.State
                .StringField("Postcode") = mPostalAddress.Postcode
                .StringField("Country") = mPostalAddress.Country
                .StringField("AltAddress1") = mStreetAddress.Address1
                .StringField("AltAddress2") = mStreetAddress.Address2
                .StringField("AltCity") = mStreetAddress.City
                .StringField("AltState") = mStreetAddress.State
                .StringField("AltPostcode") = mStreetAddress.Postcode
                .StringField("AltCountry") = mStreetAddress.Country
                .StringField("Telephone") = mTelephone
                .StringField("Fax") = mFax
                .StringField("Email") = mEmail
                .StringField("RegisteredName") = mTradingName
                .StringField("ABN") = mABN
                .BooleanField("Marketing") = mMarketing
                .StringField("WebAddress") = mWebAddress
                .IntegerField("Activity") = mActivity
                .IntegerField("CrossRefClientID") = mCrossRefClientID
                .IntegerField("BusinessCodeID") = mBusinessCodeID
                .IntegerField("FSRAType") = mComplianceType
                .BooleanField("ContactByTelephone") = mContactByTelephone
                .StringField("TelephoneContact") = mTelephoneContact
                .BooleanField("ContactByMail") = mContactByMail
                .StringField("MailContact") = mMailContact
                .BooleanField("ContactByEmail") = mContactByEmail
                .StringField("EmailContact") = mEmailContact
                ' The fax contact columns are cleared on every write, as this class has no fax
                ' contact fields of its own.
                .IntegerField("ContactByFax") = 0
                .StringField("FaxContact") = ""
                .BooleanField("ContactBySMS") = mContactBySms
                .StringField("ContactSMS") = mSmsContact
                .NullableDateField("LOADate") = mLOADate
                .NullableDateField("LOEDate") = mLOEDate
                .BooleanField("Archivable") = mArchivable
                .IntegerField("ASICType") = mAsicType
                .NullableDateField("ElectronicDeliveryDate") = mElectronicDeliveryDate
                .IntegerField("ExternalClientID") = mExternalClientID
                .StringField("Username") = mModifiedBy
                ' Stamped with the current date on every write, with no time part.
                .DateField("LastModified") = Today
                ' These columns are filled only for a new row; later commits leave them as stored,
                ' including any unallocated cash recorded elsewhere.
                If mIsNew Then
                    .CurrencyField("UnallocatedCash") = 0
                    .StringField("Creator") = "SmartOffice"
                    .DateField("CreatedDate") = Today
                    .StringField("NabEftAccount") = ""
                    .StringField("ClientReference") = ""
                    .DecimalField("ImputedTaxCredit") = 0
                    .BooleanField("CopyToAltAddress") = False
                    .BooleanField("IsPayGstToLloyds") = False
                End If
                ' Written on every commit, so once Save has raised the flag for a registered
                ' client it stays in the row.
                .BooleanField("UpdateQlikSense") = Me.UpdateQlikSense
                .Update()
            End With
        End Using

    End Sub

    Private mUpdateQlikSense As Boolean = False
    Public Property UpdateQlikSense As Boolean
        Get
            Return mUpdateQlikSense
        End Get
        Set(value As Boolean)
            ' Changing this flag counts as a client change, which by itself makes the next Save
            ' commit the row.
            If mUpdateQlikSense = value Then Return
            mUpdateQlikSense = value
            mIsDirty = True
        End Set
    End Property

#End Region

End Class
