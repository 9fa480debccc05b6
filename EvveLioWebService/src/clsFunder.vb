' Wraps a funder identifier. The constructor stores a positive ID as a Funder value and reads its
' FundMLFunder row through OpenReadOnly. Code then maps the stored ID to a fixed short code.
Option Strict On
Option Explicit On
Option Infer Off

Public Class clsFunder
    Private mIsNew As Boolean, mIsDirty As Boolean
    Private mFunderID As Funder

    Private mCode As String

#Region "Recordsets"

    Private Function SqlByID() As String
        ' CInt makes the query carry the number, for example "= 6" for MacquariePacific, rather
        ' than the member name; the constructor calls this only after setting a positive ID.
        Return "SELECT * FROM FundMLFunder WHERE FundMLFunderID  = " & CInt(mFunderID)
    End Function


#End Region

#Region "Constructors"
    Public Sub New(ByVal funderID As Integer)
        mIsNew = True
        ' A zero or negative ID skips the read and leaves mFunderID at 0, Funder.Unknown, and Code
        ' then throws.
        If funderID <= 0 Then Return
        ' Any positive integer casts, including ones with no Funder member such as 2.
        mFunderID = CType(funderID, Funder)
        Dim rsFunder As clsRecordset = OpenReadOnly(SqlByID())
        ' The ID is taken again from the row that was read. With no row it stays as given.
        If Not rsFunder.EOF Then mFunderID = CType(rsFunder.IntegerField("FundMLFunderID"), Funder)

        rsFunder = Nothing
    End Sub

#End Region

#Region "Code to identify the funder"

    Public ReadOnly Property IsMacquariePacific() As Boolean
        Get
            Return (mFunderID = Funder.MacquariePacific)
        End Get

    End Property

    Public ReadOnly Property Code() As String
        Get
            ' Funder.Unknown and any number without a member reach Case Else and raise clsAssert.
            Select Case mFunderID
                Case Funder.NorthState
                    Code = "NorthState"
                Case Funder.CentrepointAlliance
                    Code = "CentreAll"
                Case Funder.Hunter
                    Code = "Hunter"
                Case Funder.Elantis
                    Code = "Elantis"
                Case Funder.MacquariePacific
                    Code = "MacquariePacific"
                Case Funder.Premium
                    Code = "Premium"
                Case Funder.PremiumPay
                    Code = "PremiumPay"
                Case Funder.Principal
                    Code = "Principal"
                Case Funder.Qpr
                    Code = "QPR"
                Case Funder.RedPlanet
                    Code = "RedPlanet"
                Case Funder.Attvest
                    Code = "Attvest"
                Case Funder.InsurePremium
                    Code = "Insure PF"
                Case Else
                    Throw New clsAssert("Unknown funder.")
            End Select
        End Get
    End Property


#End Region

End Class
