''' <summary>
''' Holds one row of the ClientContact table, tracks whether that row exists yet and whether it has
''' been edited, and writes it back. The constructor picks an id, reads the row from a passed
''' recordset or by querying that id, and clears IsNew only when a row was actually read. Setters
''' mark the contact dirty only on a real change. Save sets the parent, takes a fresh id for a new
''' contact, saves a linked clsWBSmartOfficeClientContact if one has been created, and then commits
''' only when the contact is new or dirty.
''' </summary>
Public Class clsContact
    ''' <summary>
    ''' Starts True and is cleared only after a row is read in the constructor or written in Save;
    ''' while it is True, Save takes a new id from GetNextID.
    ''' </summary>
    Private mIsNew As Boolean = True
    Public ReadOnly Property IsNew As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    ''' <summary>
    ''' Loading writes straight to the backing fields, so a freshly loaded contact is not dirty
    ''' until a setter changes something.
    ''' </summary>
    Private mIsDirty As Boolean = False
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return mIsDirty
        End Get
    End Property

    Private mContactID As Integer
    Public ReadOnly Property ContactID As Integer
        Get
            Return mContactID
        End Get
    End Property

    Private mTitle As String = ""
    Public Property Title As String
        Get
            Return mTitle
        End Get
        Set(value As String)
            ' VB string = treats Nothing and "" as equal, so assigning Nothing to an empty field
            ' is no change and does not set mIsDirty.
            If mTitle = value Then Exit Property
            mTitle = value
            mIsDirty = True
        End Set
    End Property

    Private mFirstName As String = ""
    Public Property FirstName As String
        Get
            Return mFirstName
        End Get
        Set(value As String)
            If mFirstName = value Then Exit Property
            mFirstName = value
            mIsDirty = True
        End Set
    End Property

    Private mLastName As String = ""
    Public Property LastName As String
        Get
            Return mLastName
        End Get
        Set(value As String)
            If mLastName = value Then Exit Property
            mLastName = value
            mIsDirty = True
        End Set
    End Property

    Private mTelephone As String = ""
    Public Property Telephone As String
        Get
            Return mTelephone
        End Get
        Set(value As String)
            If mTelephone = value Then Exit Property
            mTelephone = value
            mIsDirty = True
        End Set
    End Property

    Private mFax As String = ""
    Public Property Fax As String
        Get
            Return mFax
        End Get
        Set(value As String)
            If mFax = value Then Exit Property
            mFax = value
            mIsDirty = True
        End Set
    End Property

    Private mMobile As String = ""
    Public Property Mobile As String
        Get
            Return mMobile
        End Get
        Set(value As String)
            If mMobile = value Then Exit Property
            mMobile = value
            mIsDirty = True
        End Set
    End Property

    Private mEmail As String = ""
    Public Property Email As String
        Get
            Return mEmail
        End Get
        Set(value As String)
            If mEmail = value Then Exit Property
            mEmail = value
            mIsDirty = True
        End Set
    End Property

    Private mJobTitle As String = ""
    Public Property JobTitle As String
        Get
            Return mJobTitle
        End Get
        Set(value As String)
            If mJobTitle = value Then Exit Property
            mJobTitle = value
            mIsDirty = True
        End Set
    End Property

    Private mComment As String = ""
    Public Property Comment As String
        Get
            Return mComment
        End Get
        Set(value As String)
            If mComment = value Then Exit Property
            mComment = value
            mIsDirty = True
        End Set
    End Property

    Private mDateOfBirth As Date?
    Public Property DateOfBirth As Date?
        Get
            Return mDateOfBirth
        End Get
        Set(value As Date?)
            ' A Date? with no value boxes to Nothing and Object.Equals(Nothing, Nothing) is True,
            ' so clearing an already empty date is not a change, while Nothing against any date
            ' is.
            If Object.Equals(mDateOfBirth, value) Then Exit Property
            mDateOfBirth = value
            mIsDirty = True
        End Set
    End Property

    ''' <summary>
    ''' A contact that no row was read for keeps 2; loading overwrites it from the SortOrder column.
    ''' </summary>
    Private mSortOrder As Integer = 2
    Public Property SortOrder() As Integer
        Get
            Return mSortOrder
        End Get
        Set(ByVal Value As Integer)
            If mSortOrder = Value Then Exit Property
            mSortOrder = Value
            mIsDirty = True
        End Set
    End Property

    Private mParentID As Integer
    ''' <summary>
    ''' The setter is private, so only Save changes the parent, and the dirty flag is raised only
    ''' when the parent differs.
    ''' </summary>
    Public Property ParentID As Integer
        Get
            Return mParentID
        End Get
        Private Set(value As Integer)
            If mParentID = value Then Exit Property
            mParentID = value
            mIsDirty = True
        End Set
    End Property

    Private mSmartOfficeContact As clsWBSmartOfficeClientContact
    Public Property SmartOfficeContactReference As clsWBSmartOfficeClientContact
        Get
            ' Created on first read with the id as it is at that moment; Save later overwrites its
            ' ClientContactID with the final id. Save checks the field rather than this property,
            ' so only a reference that was read or assigned here is saved.
            If mSmartOfficeContact Is Nothing Then mSmartOfficeContact = New clsWBSmartOfficeClientContact(Me.mContactID)
            Return mSmartOfficeContact
        End Get
        Set(value As clsWBSmartOfficeClientContact)
            mSmartOfficeContact = value
        End Set
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return GetFullName(mTitle, mFirstName, mLastName)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return GetName(mFirstName, mLastName)
        End Get
    End Property

    Public Sub New(id As Integer, rec As clsRecordset)
        ' An id of 0 is replaced by GetNewID's result before any lookup.
        If id = 0 Then
            id = GetNewID()
        End If
        mContactID = id

        ' With no recordset and an id of zero or less, nothing is read and the contact stays new
        ' with default fields.
        If rec Is Nothing AndAlso id <= 0 Then Exit Sub


        ' A passed recordset is read at its current row whatever the id; otherwise
        ' ClientContactSQL queries by mContactID, which is why mContactID is set first.
        Dim tempRec As clsRecordset = If(rec Is Nothing, OpenReadOnly(ClientContactSQL), rec)
        With tempRec
            ' An empty result leaves IsNew True, so a later Save takes a new id from GetNextID
            ' instead of keeping the requested one.
            If .EOF Then Exit Sub

            ' The row's own id replaces the requested one, which matters when the row came from a
            ' caller's recordset.
            mContactID = .IntegerField("ClientContactID")
            mParentID = .IntegerField("ClientID")
            mTitle = .StringField("Title")
            mFirstName = .StringField("FirstName")
            mLastName = .StringField("LastName")
            mTelephone = .StringField("Telephone")
            mFax = .StringField("Fax")
            mMobile = .StringField("Mobile")
            mEmail = .StringField("Email")
            mJobTitle = .StringField("JobTitle")
            mComment = .StringField("Comment")
            mDateOfBirth = .NullableDateField("DateOfBirth")
            mSortOrder = .IntegerField("SortOrder")
        End With

        ' A contact exists in the database
        mIsNew = False
    End Sub

    Public Sub Save(parentID As Integer)
        Me.ParentID = parentID

        ' Taken on entry, before the id and parent steps change anything. Example: a loaded
        ' contact with no edits saved under the same parent gives False, so only the reference is
        ' saved and no row is written.
        Dim firstSave As Boolean = mIsNew Or mIsDirty
        If mIsNew Then
            ' The id is assigned before the reference is saved, so the reference receives the id
            ' the row will be written under.
            mContactID = GetNextID("ClientContact", "ClientContactID")
        End If

        'Financial Advisor
        If mSmartOfficeContact IsNot Nothing Then
            ' This runs even when the contact itself has no changes and no commit follows.
            mSmartOfficeContact.ClientContactID = mContactID
            mSmartOfficeContact.Save()
        End If

        If Not firstSave Then Exit Sub

        Commit()
        ' Saved, so a second Save neither takes a new id nor inserts the row again.
        mIsNew = False
        mIsDirty = False
    End Sub

    Private Sub Commit()
        ' ClientContactSQL filters on mContactID, so an existing row with that id is updated; when
        ' none exists, AddNew inserts one.
        Using rec As clsRecordset = OpenReadWrite(ClientContactSQL)
            With rec
                If .EOF Then .AddNew()
                ' The id is written explicitly because it comes from GetNextID and not from the
                ' database.
                .IntegerField("ClientContactID") = Me.ContactID
                .IntegerField("ClientID") = Me.ParentID
                .StringField("Title") = Me.Title
                .StringField("FirstName") = Me.FirstName
                .StringField("LastName") = Me.LastName
                .StringField("Telephone") = Me.Telephone
                .StringField("Fax") = Me.Fax
                .StringField("Mobile") = Me.Mobile
                .StringField("Email") = Me.Email
                .StringField("JobTitle") = Me.JobTitle
                .StringField("Comment") = Me.Comment
                .NullableDateField("DateOfBirth") = Me.DateOfBirth
                .IntegerField("SortOrder") = Me.SortOrder
                .Update()
            End With
        End Using

    End Sub

    Private ReadOnly Property ClientContactSQL() As String
        Get
            ' The Integer id is appended as text, for example 15 gives "... WHERE ClientContactID
            ' = 15".
            Return "SELECT * FROM ClientContact WHERE ClientContactID = " & mContactID
        End Get
    End Property

End Class
