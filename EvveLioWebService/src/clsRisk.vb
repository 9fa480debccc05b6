''' <summary>
''' Loads a risk row by ID, with its client, section, underwriter and policy number, and tracks
''' edits through a dirty flag that is set only on a real change. The underwriter object is built
''' lazily from UnderwriterID and rebuilt once that ID changes, and IsNormal reads through it.
''' Policy numbers are trimmed, and an empty one is stored as the T/B/A placeholder, which is also
''' the value before any row is loaded.
''' </summary>
Public Class clsRisk
    Public Const POLICY_NUMBER_TBA As String = "T/B/A"


    Private mIsNew As Boolean
    Private mIsDirty As Boolean

    Private mRiskID As Integer
    Private mClientID As Integer
    Private mSectionID As Integer
    Private mUnderwriterID As Integer

    Private mPolicyNumber As String = POLICY_NUMBER_TBA

    Private mUnderwriter As clsUnderwriter

    Public Shared Function SqlByID(ByVal id As Integer) As String
        Return "SELECT * FROM Risk WHERE RiskID  = " & id

    End Function

    Public Sub New(ByVal riskID As Integer)
        Dim rs As clsRecordset

        mIsNew = True

        If riskID <= 0 Then Exit Sub

        mRiskID = riskID

        rs = OpenReadOnly(SqlByID(mRiskID))

        With rs


            ' If no row matches, the given ID is kept but the object stays new with default fields
            ' and the placeholder policy number.
            If .EOF Then Exit Sub

            mRiskID = .IntegerField("RiskID")
            mClientID = .IntegerField("ClientID")
            mSectionID = .IntegerField("SectionID")
            mUnderwriterID = .IntegerField("UnderwriterID")

            mPolicyNumber = .StringField("PolicyNumber")

        End With

        mIsNew = False

    End Sub

    Public Property ClientID As Integer
        Get
            Return mClientID
        End Get
        Set(value As Integer)
            If mClientID = value Then Exit Property
            mClientID = value
            mIsDirty = True
        End Set
    End Property

    Public Property SectionID As Integer
        Get
            Return mSectionID
        End Get
        Set(value As Integer)
            If mSectionID = value Then Exit Property
            mSectionID = value
            mIsDirty = True
        End Set
    End Property

    Public ReadOnly Property IsNormal As Boolean
        Get
            Return Underwriter.IsNormal
        End Get
    End Property


    Public ReadOnly Property Underwriter() As clsUnderwriter
        Get
            ' A later change to UnderwriterID is picked up on the next read because the cached
            ' object's ID no longer matches.
            If mUnderwriter Is Nothing OrElse mUnderwriter.UnderwriterID <> mUnderwriterID Then
                mUnderwriter = New clsUnderwriter(mUnderwriterID)
            End If
            Return mUnderwriter

        End Get
    End Property

    Public Property UnderwriterID() As Integer
        Get
            Return mUnderwriterID
        End Get
        Set(ByVal value As Integer)
            If mUnderwriterID <> value Then
                mUnderwriterID = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property PolicyNumber() As String
        Get
            Return mPolicyNumber
        End Get
        Set(ByVal value As String)

            ' Trim is called on the value, so it must not be Nothing. Example: "   " becomes
            ' "T/B/A", and " AB12 " is stored as "AB12".
            Dim trimmedValue As String = value.Trim

            If String.IsNullOrEmpty(trimmedValue) Then trimmedValue = POLICY_NUMBER_TBA

            ' The comparison runs after trimming, so setting " X " over "X" leaves the record
            ' clean.
            If mPolicyNumber <> trimmedValue Then
                mPolicyNumber = trimmedValue
                mIsDirty = True
            End If
        End Set
    End Property
End Class
