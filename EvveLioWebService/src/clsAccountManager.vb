' Loads one account manager row by ID into private fields and tracks two flags: whether a row was
' found, and whether any property has changed since. The constructor sets the ID first, builds the
' SELECT through AccountManagerSQL, copies each column into its field and only then clears the new
' flag. Every setter marks the object dirty only when the value actually differs.
Option Explicit On


Public Class clsAccountManager

    ''' <summary>
    ''' Starts True and becomes False only after a matching row is read, so an ID of zero or below,
    ''' or an ID with no row, leaves it True.
    ''' </summary>
    Private mIsNew As Boolean = True
    ''' <summary>
    ''' Set by any setter that changes a value; loading in the constructor bypasses the setters and
    ''' leaves it False.
    ''' </summary>
    Private mIsDirty As Boolean

    Private mAccountManagerID As Integer
    Private mBranchID As Integer
    Private mAMGroupID As Integer
    Private mCode As String
    Private mAbbrev As String
    Private mDescription As String
    Private mJobTitle As String
    Private mQualification As String
    Private mTelephone As String
    Private mFax As String
    Private mEmail As String

    ''' <summary>
    ''' The Integer ID is concatenated into the SQL text, so ID 42 gives "SELECT * FROM
    ''' AccountManager WHERE AccountManagerID = 42".
    ''' </summary>
    Private ReadOnly Property AccountManagerSQL As String
        Get
            Return "SELECT * FROM AccountManager " &
                "WHERE AccountManagerID = " & mAccountManagerID
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            Return mIsDirty
        End Get
    End Property

    Public ReadOnly Property AccountManagerID As Integer
        Get
            Return mAccountManagerID
        End Get
    End Property

    Public Property Code As String
        Get
            Return mCode
        End Get
        Set(value As String)
            ' Assigning the current value returns early and leaves IsDirty unchanged; VB string
            ' "=" treats Nothing and "" as equal, so setting "" on a Nothing field does not mark
            ' the object dirty.
            If mCode = value Then Exit Property
            mCode = value
            mIsDirty = True
        End Set
    End Property

    Public Property Abbrev As String
        Get
            Return mAbbrev
        End Get
        Set(value As String)
            If mAbbrev = value Then Exit Property
            mAbbrev = value
            mIsDirty = True
        End Set
    End Property

    Public Property BranchID As Integer
        Get
            Return mBranchID
        End Get
        Set(value As Integer)
            If mBranchID = value Then Exit Property
            mBranchID = value
            mIsDirty = True
        End Set
    End Property

    Public Property AMGroupID As Integer
        Get
            Return mAMGroupID
        End Get
        Set(value As Integer)
            If mAMGroupID = value Then Exit Property
            mAMGroupID = value
            mIsDirty = True
        End Set
    End Property

    Public Property Description As String
        Get
            Return mDescription
        End Get
        Set(value As String)
            If mDescription = value Then Exit Property
            mDescription = value
            mIsDirty = True
        End Set
    End Property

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

    Public Property Qualification As String
        Get
            Return mQualification
        End Get
        Set(value As String)
            If mQualification = value Then Exit Property
            mQualification = value
            mIsDirty = True
        End Set
    End Property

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

    Public Sub New(Optional ByVal accountManagerID As Integer = 0)
        ' Zero or negative gives a blank object and no query is run.
        If accountManagerID <= 0 Then Exit Sub

        ' Must be set before AccountManagerSQL is read, because the WHERE clause is built from
        ' this field.
        mAccountManagerID = accountManagerID
        Dim prsAccountManager = OpenReadOnly(AccountManagerSQL)
        ' With no row, the requested ID is kept, IsNew stays True and every other field keeps its
        ' default.
        If prsAccountManager.EOF Then Exit Sub

        mAccountManagerID = prsAccountManager.IntegerField("AccountManagerID")
        mCode = prsAccountManager.StringField("Code")
        mAbbrev = prsAccountManager.StringField("Abbrev")
        mDescription = prsAccountManager.StringField("Description")
        mBranchID = prsAccountManager.IntegerField("BranchID")
        mAMGroupID = prsAccountManager.IntegerField("AMGroupID")
        mJobTitle = prsAccountManager.StringField("JobTitle")
        ' The column is Qualifications, plural, while the field and property are singular.
        mQualification = prsAccountManager.StringField("Qualifications")
        mTelephone = prsAccountManager.StringField("Telephone")
        mFax = prsAccountManager.StringField("Fax")
        mEmail = prsAccountManager.StringField("Email")

        prsAccountManager = Nothing
        ' Comes last so IsNew turns False only after every field has loaded.
        mIsNew = False
    End Sub

End Class
