''' <summary>
''' Loads a policy row by ID, reading its class, its underwriter ID and a compliance type that is
''' stored as an integer in the FSRAType column. The Underwriter object is created lazily and is
''' rebuilt whenever its ID no longer matches the stored underwriter ID. IsCoinsurance reads through
''' that object. Setters mark the object dirty only when a value really changes.
''' </summary>
Public Class clsPolicy

    Private mIsNew As Boolean
    Private mIsDirty As Boolean

    Private mPolicyID As Integer
    Private mClassID As Integer
    Private mUnderwriterID As Integer

    Private mUnderwriter As clsUnderwriter

    Private mComplianceType As Compliance

    Private Function SqlByID(id As Integer) As String
        Return "SELECT * FROM Policy WHERE PolicyID  = " & id
    End Function

    Public Sub New(ByVal id As Integer)

        Dim rs As clsRecordset

        mIsNew = True

        ' A non-positive ID leaves the object new with every field zero.
        If id <= 0 Then Exit Sub

        mPolicyID = id
        rs = OpenReadOnly(SqlByID(mPolicyID))

        With rs
            mPolicyID = .IntegerField("PolicyID")
            mClassID = .IntegerField("ClassID")
            mUnderwriterID = .IntegerField("UnderwriterID")
            ' CType does not validate enum values, so a stored number with no matching Compliance
            ' member is kept as that number.
            mComplianceType = CType(.IntegerField("FSRAType"), Compliance)

        End With

    End Sub


    Public Property PolicyID() As Integer
        Get
            Return mPolicyID
        End Get
        Private Set(ByVal Value As Integer)
            If mPolicyID <> Value Then
                mPolicyID = Value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property ClassID() As Integer
        Get
            Return mClassID
        End Get
        Set(ByVal value As Integer)
            If mClassID <> value Then
                mClassID = value
                mIsDirty = True
            End If
        End Set
    End Property


    Public ReadOnly Property IsCoinsurance As Boolean
        Get
            Return Underwriter.IsCoinsurance
        End Get
    End Property

    Public ReadOnly Property Underwriter() As clsUnderwriter
        Get
            ' Comparing IDs keeps the cached underwriter in step with mUnderwriterID without
            ' manual invalidation.
            If mUnderwriter Is Nothing OrElse mUnderwriter.UnderwriterID <> mUnderwriterID Then
                mUnderwriter = New clsUnderwriter(mUnderwriterID)
            End If
            Return mUnderwriter

        End Get

    End Property

    Public Property ComplianceType As Compliance
        Get
            Return mComplianceType
        End Get
        Set(value As Compliance)
            If mComplianceType <> value Then
                mComplianceType = value
                mIsDirty = True
            End If
        End Set
    End Property
End Class
