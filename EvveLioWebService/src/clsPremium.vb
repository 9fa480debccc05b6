''' <summary>
''' Holds the parts of an insurance premium as 28 Decimal amounts, most of them paired with a
''' matching Tax amount, and adds them up into derived totals. Levies and Fees group some of the
''' parts, and TotalPremium combines Base, Levies and Fees. Commissions, overseas taxes, Pwc and Ipt
''' stay outside those totals. Add accumulates another premium into this one field by field, and the
''' Sum extensions build on it. Equals compares all 28 stored fields.
''' </summary>
Public Class clsPremium
    Implements IEquatable(Of clsPremium)

    ''' <summary>
    ''' Every field starts at zero, so a new instance is a neutral starting point for Add.
    ''' </summary>
    Private mBase As Decimal
    Private mBaseTax As Decimal
    Private mEQC As Decimal
    Private mEQCTax As Decimal
    Private mFire As Decimal
    Private mFireTax As Decimal
    Private mCommissionCEQ As Decimal
    Private mCommissionCEQTax As Decimal
    Private mStamp As Decimal
    Private mStampTax As Decimal
    Private mCompanyEQ As Decimal
    Private mCompanyEQTax As Decimal
    Private mUnderwriterLevy As Decimal
    Private mUnderwriterLevyTax As Decimal
    Private mSpecial As Decimal
    Private mSpecialTax As Decimal
    Private mAdmin As Decimal
    Private mAdminTax As Decimal
    Private mCommission As Decimal
    Private mCommissionTax As Decimal
    Private mPrimaryAssociateCommission As Decimal
    Private mPrimaryAssociateCommissionTax As Decimal
    Private mSecondaryAssociateCommission As Decimal
    Private mSecondaryAssociateCommissionTax As Decimal
    ''' <summary>
    ''' The two overseas tax fields have no base amount of their own and are not counted in any
    ''' derived total.
    ''' </summary>
    Private mBaseOverseasTax As Decimal
    Private mFireOverseasTax As Decimal
    Private mPwc As Decimal
    Private mIpt As Decimal

    Public Property [Base]() As Decimal
        Set(ByVal value As Decimal)
            ' Assigning the value already held returns early, and the result is the same as
            ' assigning it again.
            If mBase = value Then Exit Property
            mBase = value
        End Set
        Get
            Return mBase
        End Get
    End Property

    Public Property BaseTax() As Decimal
        Set(ByVal value As Decimal)
            If mBaseTax = value Then Exit Property
            mBaseTax = value
        End Set
        Get
            Return mBaseTax
        End Get
    End Property

    ''' <summary>
    ''' EQC, Fire, Stamp, CompanyEQ and UnderwriterLevy together make up Levies, and each one's Tax
    ''' counterpart makes up LeviesTax.
    ''' </summary>
    Public Property EQC() As Decimal
        Set(ByVal value As Decimal)
            If mEQC = value Then Exit Property
            mEQC = value
        End Set
        Get
            Return mEQC
        End Get
    End Property

    Public Property EQCTax() As Decimal
        Set(ByVal value As Decimal)
            If mEQCTax = value Then Exit Property
            mEQCTax = value
        End Set
        Get
            Return mEQCTax
        End Get
    End Property

    Public Property Fire() As Decimal
        Set(ByVal value As Decimal)
            If mFire = value Then Exit Property
            mFire = value
        End Set
        Get
            Return mFire
        End Get
    End Property

    Public Property FireTax() As Decimal
        Set(ByVal value As Decimal)
            If mFireTax = value Then Exit Property
            mFireTax = value
        End Set
        Get
            Return mFireTax
        End Get
    End Property

    ''' <summary>
    ''' CommissionCEQ and its tax are only compared by Equals and accumulated by Add, and no total
    ''' includes them.
    ''' </summary>
    Public Property CommissionCEQ() As Decimal
        Set(ByVal value As Decimal)
            If mCommissionCEQ = value Then Exit Property
            mCommissionCEQ = value
        End Set
        Get
            Return mCommissionCEQ
        End Get
    End Property

    Public Property CommissionCEQTax() As Decimal
        Set(ByVal value As Decimal)
            If mCommissionCEQTax = value Then Exit Property
            mCommissionCEQTax = value
        End Set
        Get
            Return mCommissionCEQTax
        End Get
    End Property

    Public Property Stamp() As Decimal
        Set(ByVal value As Decimal)
            If mStamp = value Then Exit Property
            mStamp = value
        End Set
        Get
            Return mStamp
        End Get
    End Property

    Public Property StampTax() As Decimal
        Set(ByVal value As Decimal)
            If mStampTax = value Then Exit Property
            mStampTax = value
        End Set
        Get
            Return mStampTax
        End Get
    End Property

    Public Property CompanyEQ() As Decimal
        Set(ByVal value As Decimal)
            If mCompanyEQ = value Then Exit Property
            mCompanyEQ = value
        End Set
        Get
            Return mCompanyEQ
        End Get
    End Property

    Public Property CompanyEQTax() As Decimal
        Set(ByVal value As Decimal)
            If mCompanyEQTax = value Then Exit Property
            mCompanyEQTax = value
        End Set
        Get
            Return mCompanyEQTax
        End Get
    End Property

    Public Property UnderwriterLevy() As Decimal
        Set(ByVal value As Decimal)
            If mUnderwriterLevy = value Then Exit Property
            mUnderwriterLevy = value
        End Set
        Get
            Return mUnderwriterLevy
        End Get
    End Property

    Public Property UnderwriterLevyTax() As Decimal
        Set(ByVal value As Decimal)
            If mUnderwriterLevyTax = value Then Exit Property
            mUnderwriterLevyTax = value
        End Set
        Get
            Return mUnderwriterLevyTax
        End Get
    End Property

    ''' <summary>
    ''' Special and Admin together make up Fees, and their Tax counterparts make up FeesTax.
    ''' </summary>
    Public Property Special() As Decimal
        Set(ByVal value As Decimal)
            If mSpecial = value Then Exit Property
            mSpecial = value
        End Set
        Get
            Return mSpecial
        End Get
    End Property

    Public Property SpecialTax() As Decimal
        Set(ByVal value As Decimal)
            If mSpecialTax = value Then Exit Property
            mSpecialTax = value
        End Set
        Get
            Return mSpecialTax
        End Get
    End Property

    Public Property Admin() As Decimal
        Set(ByVal value As Decimal)
            If mAdmin = value Then Exit Property
            mAdmin = value
        End Set
        Get
            Return mAdmin
        End Get
    End Property

    Public Property AdminTax() As Decimal
        Set(ByVal value As Decimal)
            If mAdminTax = value Then Exit Property
            mAdminTax = value
        End Set
        Get
            Return mAdminTax
        End Get
    End Property

    ''' <summary>
    ''' Commission and the primary and secondary associate commissions, with their taxes, are left
    ''' out of TotalPremium and every other derived total.
    ''' </summary>
    Public Property Commission() As Decimal
        Set(ByVal value As Decimal)
            If mCommission = value Then Exit Property
            mCommission = value
        End Set
        Get
            Return mCommission
        End Get
    End Property

    Public Property CommissionTax() As Decimal
        Set(ByVal value As Decimal)
            If mCommissionTax = value Then Exit Property
            mCommissionTax = value
        End Set
        Get
            Return mCommissionTax
        End Get
    End Property

    Public Property PrimaryAssociateCommission() As Decimal
        Set(ByVal value As Decimal)
            If mPrimaryAssociateCommission = value Then Exit Property
            mPrimaryAssociateCommission = value
        End Set
        Get
            Return mPrimaryAssociateCommission
        End Get
    End Property

    Public Property PrimaryAssociateCommissionTax() As Decimal
        Set(ByVal value As Decimal)
            If mPrimaryAssociateCommissionTax = value Then Exit Property
            mPrimaryAssociateCommissionTax = value
        End Set
        Get
            Return mPrimaryAssociateCommissionTax
        End Get
    End Property

    Public Property SecondaryAssociateCommission() As Decimal
        Set(ByVal value As Decimal)
            If mSecondaryAssociateCommission = value Then Exit Property
            mSecondaryAssociateCommission = value
        End Set
        Get
            Return mSecondaryAssociateCommission
        End Get
    End Property

    Public Property SecondaryAssociateCommissionTax() As Decimal
        Set(ByVal value As Decimal)
            If mSecondaryAssociateCommissionTax = value Then Exit Property
            mSecondaryAssociateCommissionTax = value
        End Set
        Get
            Return mSecondaryAssociateCommissionTax
        End Get
    End Property

    Public Property BaseOverseasTax() As Decimal
        Set(ByVal value As Decimal)
            If mBaseOverseasTax = value Then Exit Property
            mBaseOverseasTax = value
        End Set
        Get
            Return mBaseOverseasTax
        End Get
    End Property

    Public Property FireOverseasTax() As Decimal
        Set(ByVal value As Decimal)
            If mFireOverseasTax = value Then Exit Property
            mFireOverseasTax = value
        End Set
        Get
            Return mFireOverseasTax
        End Get
    End Property

    ''' <summary>
    ''' Pwc and Ipt have no Tax counterpart and appear only in Equals and Add.
    ''' </summary>
    Public Property Pwc() As Decimal
        Set(ByVal value As Decimal)
            If mPwc = value Then Exit Property
            mPwc = value
        End Set
        Get
            Return mPwc
        End Get
    End Property

    Public Property Ipt() As Decimal
        Set(ByVal value As Decimal)
            If mIpt = value Then Exit Property
            mIpt = value
        End Set
        Get
            Return mIpt
        End Get
    End Property

    ''' <summary>
    ''' Equality is value-based over all 28 stored fields, and derived totals are not compared
    ''' separately. Because Decimal equality ignores scale, 1.0 and 1.00 count as equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal rhs As clsPremium) As Boolean Implements System.IEquatable(Of clsPremium).Equals

        ' AndAlso stops at the first field that differs, so the order of the checks only affects
        ' speed, not the result.
        Return ( _
            Base = rhs.Base _
            AndAlso BaseTax = rhs.BaseTax _
            AndAlso EQC = rhs.EQC _
            AndAlso EQCTax = rhs.EQCTax _
            AndAlso Fire = rhs.Fire _
            AndAlso FireTax = rhs.FireTax _
            AndAlso Stamp = rhs.Stamp _
            AndAlso StampTax = rhs.StampTax _
            AndAlso CompanyEQ = rhs.CompanyEQ _
            AndAlso CompanyEQTax = rhs.CompanyEQTax _
            AndAlso UnderwriterLevy = rhs.UnderwriterLevy _
            AndAlso UnderwriterLevyTax = rhs.UnderwriterLevyTax _
            AndAlso Special = rhs.Special _
            AndAlso SpecialTax = rhs.SpecialTax _
            AndAlso Admin = rhs.Admin _
            AndAlso AdminTax = rhs.AdminTax _
            AndAlso Commission = rhs.Commission _
            AndAlso CommissionTax = rhs.CommissionTax _
            AndAlso CommissionCEQ = rhs.CommissionCEQ _
            AndAlso CommissionCEQTax = rhs.CommissionCEQTax _
            AndAlso PrimaryAssociateCommission = rhs.PrimaryAssociateCommission _
            AndAlso PrimaryAssociateCommissionTax = rhs.PrimaryAssociateCommissionTax _
            AndAlso SecondaryAssociateCommission = rhs.SecondaryAssociateCommission _
            AndAlso SecondaryAssociateCommissionTax = rhs.SecondaryAssociateCommissionTax _
            AndAlso BaseOverseasTax = rhs.BaseOverseasTax _
            AndAlso FireOverseasTax = rhs.FireOverseasTax _
            AndAlso Pwc = rhs.Pwc _
            AndAlso Ipt = rhs.Ipt)
    End Function

    ''' <summary>
    ''' Mutates this instance and only reads rhs. For example, Base 100 plus rhs.Base 50 leaves Base
    ''' at 150, and every other field is summed the same way.
    ''' </summary>
    Public Sub Add(ByVal rhs As clsPremium)

        ' Each addition goes through the property setter, so a zero in rhs leaves the field
        ' unchanged through the early exit.
        Base += rhs.Base
        BaseTax += rhs.BaseTax
        EQC += rhs.EQC
        EQCTax += rhs.EQCTax
        Fire += rhs.Fire
        FireTax += rhs.FireTax
        Stamp += rhs.Stamp
        StampTax += rhs.StampTax
        CompanyEQ += rhs.CompanyEQ
        CompanyEQTax += rhs.CompanyEQTax
        UnderwriterLevy += rhs.UnderwriterLevy
        UnderwriterLevyTax += rhs.UnderwriterLevyTax
        Special += rhs.Special
        SpecialTax += rhs.SpecialTax
        Admin += rhs.Admin
        AdminTax += rhs.AdminTax
        Commission += rhs.Commission
        CommissionTax += rhs.CommissionTax
        CommissionCEQ += rhs.CommissionCEQ
        CommissionCEQTax += rhs.CommissionCEQTax
        PrimaryAssociateCommission += rhs.PrimaryAssociateCommission
        PrimaryAssociateCommissionTax += rhs.PrimaryAssociateCommissionTax
        SecondaryAssociateCommission += rhs.SecondaryAssociateCommission
        SecondaryAssociateCommissionTax += rhs.SecondaryAssociateCommissionTax
        BaseOverseasTax += rhs.BaseOverseasTax
        FireOverseasTax += rhs.FireOverseasTax
        Pwc += rhs.Pwc
        Ipt += rhs.Ipt

    End Sub

    ''' <summary>
    ''' Levies are EQC + Fire + Stamp + CompanyEQ + UWLevy
    ''' </summary>
    Public ReadOnly Property Levies() As Decimal
        Get
            ' For example, EQC 10, Fire 5, Stamp 2, CompanyEQ 3 and UnderwriterLevy 1 give Levies
            ' of 21.
            Return EQC + Fire + Stamp + CompanyEQ + UnderwriterLevy
        End Get
    End Property

    Public ReadOnly Property LeviesTax() As Decimal
        Get
            ' Uses the same five components as Levies, each taken from its Tax field.
            Return EQCTax + FireTax + StampTax + CompanyEQTax + UnderwriterLevyTax
        End Get
    End Property

    Public ReadOnly Property Fees() As Decimal
        Get
            ' For example, Special 4 and Admin 6 give Fees of 10.
            Return Special + Admin
        End Get
    End Property

    Public ReadOnly Property FeesTax() As Decimal
        Get
            Return SpecialTax + AdminTax
        End Get
    End Property

    ''' <summary>
    ''' Total Premium is Base + Levies + Fees.
    ''' The rest of the NBT is commissions/tax.
    ''' </summary>
    Public ReadOnly Property TotalPremium() As Decimal
        Get
            ' Continuing the examples above, Base 100 with Levies 21 and Fees 10 gives 131.
            ' Commissions, overseas taxes, Pwc and Ipt are not included.
            Return [Base] + Levies + Fees
        End Get
    End Property

    Public ReadOnly Property TotalPremiumTax() As Decimal
        Get
            ' Mirrors TotalPremium using the Tax fields, so BaseTax 15, LeviesTax 3 and FeesTax
            ' 1.5 give 19.5.
            Return BaseTax + LeviesTax + FeesTax
        End Get
    End Property

    Public ReadOnly Property TotalPremiumTotal() As Decimal
        Get
            ' For example, a TotalPremium of 131 plus a TotalPremiumTax of 19.5 gives 150.5.
            Return TotalPremium + TotalPremiumTax
        End Get
    End Property

    Public Overrides Function Equals(ByVal rhs As Object) As Boolean
        ' The TypeOf test is False for Nothing and for other types, and AndAlso then skips the
        ' cast, so a mismatch returns False instead of throwing.
        Return (TypeOf (rhs) Is clsPremium) AndAlso Equals(CType(rhs, clsPremium))
    End Function

End Class
