''' <summary>
''' Loads and saves one client's bank details (BSB, account number and account name) as a single
''' ClientBankAccount row keyed by ClientID. The constructor reads that row through OpenReadOnly
''' when the ID is positive. Setters mark the object dirty only on a real change. Save hands off to
''' Commit, which reopens the same row read-write. A record whose three fields all trim to empty
''' counts as blank, and Commit deletes any stored row for it instead of writing one.
''' </summary>
Public Class clsBankAccount

    Private mIsNew As Boolean
    Private mIsDirty As Boolean

    ''' <summary>
    ''' Holds the client ID passed to the constructor, which ClientBankAccountSQL and Commit use as
    ''' the ClientID key of the row.
    ''' </summary>
    Private mBankAccountID As Integer

    Private mBSBNumber As String
    Private mAccountNumber As String
    Private mAccountName As String


    Public ReadOnly Property IsNew() As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return mIsDirty
        End Get
    End Property

    Public Property BankAccountID() As Integer
        Get
            Return mBankAccountID
        End Get
        Set(ByVal value As Integer)
            mBankAccountID = value
        End Set
    End Property

    Public Property BSBNumber() As String
        Get
            Return mBSBNumber
        End Get
        Set(ByVal value As String)
            ' VB string inequality treats Nothing and "" as equal, so assigning the same text, or
            ' Nothing over an empty field, leaves the object clean.
            If mBSBNumber <> value Then
                mBSBNumber = value
                mIsDirty = True
            End If
        End Set

    End Property

    Public Property AccountNumber() As String
        Get
            Return mAccountNumber
        End Get
        Set(ByVal value As String)
            If mAccountNumber <> value Then
                mAccountNumber = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property AccountName() As String
        Get
            Return mAccountName
        End Get
        Set(ByVal value As String)
            If mAccountName <> value Then
                mAccountName = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public ReadOnly Property IsBlank() As Boolean
        Get
            ' Blank needs all three fields empty after trimming, while IsMissingDetails needs only
            ' one, so a record holding just a BSB is neither blank nor complete.
            Return String.IsNullOrEmpty(mBSBNumber.Trim) AndAlso String.IsNullOrEmpty(mAccountNumber.Trim) AndAlso String.IsNullOrEmpty(mAccountName.Trim)
        End Get
    End Property

    Public ReadOnly Property IsMissingDetails() As Boolean
        Get
            If String.IsNullOrEmpty(mBSBNumber.Trim) OrElse String.IsNullOrEmpty(mAccountNumber.Trim) OrElse String.IsNullOrEmpty(mAccountName.Trim) Then
                Return True
            End If
            Return False
        End Get
    End Property

    Public ReadOnly Property HasAtLeastOneDetail() As Boolean
        Get
            Return Not IsBlank
        End Get
    End Property

    Public ReadOnly Property HasCompleteBankDetails() As Boolean
        Get
            Return Not IsMissingDetails
        End Get
    End Property

    ''' <summary>
    ''' Fields start as empty strings so IsBlank and IsMissingDetails can call Trim even when no row
    ''' is loaded; an ID of zero or less, or a client with no row, leaves the object blank.
    ''' </summary>
    Public Sub New(ByVal clientID As Integer)

        Dim rs As clsRecordset

        mIsNew = True

        mBSBNumber = ""
        mAccountNumber = ""
        mAccountName = ""

        mBankAccountID = clientID

        If mBankAccountID <= 0 Then Exit Sub

        rs = OpenReadOnly(ClientBankAccountSQL())

        With rs

            If .EOF Then Exit Sub

            mBSBNumber = .StringField("BSBNumber")
            mAccountNumber = .StringField("AccountNumber")
            mAccountName = .StringField("AccountName")

        End With

    End Sub

    Private ReadOnly Property ClientBankAccountSQL() As String
        Get
            Return "SELECT * FROM ClientBankAccount WHERE ClientID = " & mBankAccountID
        End Get
    End Property

    Public Sub Save()


        ' mIsNew is set in the constructor and nothing in this class clears it, so this reaches
        ' Commit on every call.
        If mIsNew Or mIsDirty Then Commit()

    End Sub


    Private Sub Commit()

        Using rs As clsRecordset = OpenReadWrite(ClientBankAccountSQL)

            With rs

                ' Clearing all three fields removes the client's stored row rather than saving
                ' empty values.
                If IsBlank() Then
                    If Not .EOF Then .Delete()
                    Exit Sub
                End If

                ' With no existing row a new one is added and tagged with the client ID; otherwise
                ' the loaded row is overwritten in place, so a partly filled record is still
                ' written.
                If .EOF Then
                    .AddNew()
                    .IntegerField("ClientID") = mBankAccountID
                End If

                .StringField("BSBNumber") = mBSBNumber
                .StringField("AccountNumber") = mAccountNumber
                .StringField("AccountName") = mAccountName

                .Update()

            End With
        End Using
    End Sub


End Class
