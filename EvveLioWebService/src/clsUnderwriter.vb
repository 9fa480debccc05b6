' Loads one Underwriter row by ID and exposes its account type, ABN, name and code as properties.
' Each setter marks the object dirty only when the value actually changes. A non-positive ID skips
' the read and keeps the defaults: account type "N", empty strings and ID 0. IsNormal and
' IsCoinsurance test the account type against "N" and "C".
Option Strict On
Option Explicit On
Option Infer Off

Public Class clsUnderwriter
    Private mIsNew As Boolean, mIsDirty As Boolean
    Private mUnderwriterID As Integer
    Private mAccountType As String = "N"
    Private mABN As String = ""
    Private mName As String = ""

    Private mCode As String = ""

#Region "Load and Save"

    Public ReadOnly Property UnderwriterID() As Integer
        Get
            Return mUnderwriterID
        End Get
    End Property

    Public Sub New(ByVal underwriterID As Integer)
        mIsNew = True

        If underwriterID <= 0 Then Return
        mUnderwriterID = underwriterID

        ' The ID is an Integer, so only its digits are concatenated into the query.
        Dim rsUnderwriter As clsRecordset = OpenReadOnly("SELECT * FROM Underwriter WHERE UnderwriterID = " & mUnderwriterID)

        ' Fields go straight into the members, bypassing the setters, so a freshly loaded object
        ' is not dirty.
        mUnderwriterID = rsUnderwriter.IntegerField("UnderwriterID")
        mAccountType = rsUnderwriter("AccountType")
        mABN = rsUnderwriter("ABN")
        mName = rsUnderwriter("Name")
        mCode = rsUnderwriter("Code")

        rsUnderwriter = Nothing

    End Sub

#End Region

#Region "Properties"

    Public Property AccountType() As String
        Get
            Return mAccountType
        End Get
        Set(ByVal value As String)
            ' Visual Basic string <> treats Nothing and "" as equal, so assigning Nothing over ""
            ' leaves the object clean.
            If mAccountType <> value Then
                mAccountType = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Overridable Property Code() As String
        Get
            Code = Me.mCode
        End Get
        Set(ByVal value As String)
            ' Codes are stored upper-cased, so setting "abc" while "ABC" is held changes nothing
            ' and does not mark the object dirty.
            Dim strNewCode As String = UCase(value)
            If Me.mCode <> strNewCode Then
                Me.mCode = strNewCode
                mIsDirty = True
            End If
        End Set
    End Property

    Public Overridable Property ABN() As String
        Get
            ABN = mABN
        End Get
        Set(ByVal value As String)
            If mABN <> value Then
                mABN = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            If mName <> value Then
                mName = value
                mIsDirty = True
            End If
        End Set
    End Property

#End Region

#Region "Account type"

    ''' <summary>
    ''' An account type other than "N" or "C" makes both IsNormal and IsCoinsurance false.
    ''' </summary>
    Public ReadOnly Property IsNormal() As Boolean
        Get
            Return (AccountType = "N")
        End Get

    End Property

    Public ReadOnly Property IsCoinsurance() As Boolean
        Get
            Return (AccountType = "C")
        End Get

    End Property

#End Region

End Class
