' Wraps a private enum of invoice categories in an immutable class, so callers test category
' groups through methods rather than numbers. Instances come from the shared factories or from the
' narrowing conversion from Integer, and Sql writes the same integer back. Equality compares the
' wrapped value, so two separately created instances of one category are equal under Equals, = and
' <>. The groups overlap: EndTermCancellation is a cancellation but not financial, and
' ReferenceOnly and PolicyLoad count as new policies but not as financial.
Option Explicit On


Public Class strInvoiceCategory
    Implements IEquatable(Of strInvoiceCategory)
    Implements ISqlValue

    ''' <summary>
    ''' The values are the stored integers; 5 and 10 to 20 have no name, yet the Integer conversion
    ''' accepts them.
    ''' </summary>
    Private Enum eInvoiceCategory
        NotApplicable = 0
        Renewal = 1
        NewBusiness = 2
        TransferRenewal = 3
        ExtraPremium = 4
        ReturnPremium = 6
        TransferLapse = 7
        LapseAdvice = 8
        Cancellation = 9
        Endorsement = 21
        Quote = 22
        CancelCancellation = 23
        EndorsementCancellation = 24
        MidTermCancellation = 25
        NewBusinessCancellation = 26
        NewBusinessQuote = 27
        RenewalQuote = 28
        ReferenceOnly = 29
        PolicyLoad = 30
        EndTermCancellation = 31
        Adjustment = 32
    End Enum

    ''' <summary>
    ''' Set only in the private constructor, so an instance never changes category.
    ''' </summary>
    Private ReadOnly mInvoiceCategory As eInvoiceCategory

    Private Sub New(ByVal invoiceCategory As eInvoiceCategory)
        mInvoiceCategory = invoiceCategory
    End Sub

    ''' <summary>
    ''' Each factory call returns a new instance, so compare categories with = or Equals, not Is.
    ''' </summary>
    Public Shared Function NotApplicable() As strInvoiceCategory
        Return New strInvoiceCategory(eInvoiceCategory.NotApplicable)
    End Function

    Public Shared Function NewBusiness() As strInvoiceCategory
        Return New strInvoiceCategory(eInvoiceCategory.NewBusiness)
    End Function

    Public Shared Function Adjustment() As strInvoiceCategory
        Return New strInvoiceCategory(eInvoiceCategory.Adjustment)
    End Function

    Public Shared Function EndorsementCancellation() As strInvoiceCategory
        Return New strInvoiceCategory(eInvoiceCategory.EndorsementCancellation)
    End Function

    Public Shared Function CancelCancellation() As strInvoiceCategory
        Return New strInvoiceCategory(eInvoiceCategory.CancelCancellation)
    End Function

    Public Function IsQuote() As Boolean
        Select Case mInvoiceCategory
            Case eInvoiceCategory.Quote, eInvoiceCategory.NewBusinessQuote, eInvoiceCategory.RenewalQuote
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Anything not listed counts as financial, including an unnamed integer such as 5, which falls
    ''' to Case Else.
    ''' </summary>
    Public Function IsFinancial() As Boolean
        Select Case mInvoiceCategory
            Case eInvoiceCategory.NotApplicable, eInvoiceCategory.Quote,
                 eInvoiceCategory.NewBusinessQuote, eInvoiceCategory.RenewalQuote,
                 eInvoiceCategory.ReferenceOnly, eInvoiceCategory.PolicyLoad, eInvoiceCategory.EndTermCancellation
                Return False

            Case Else
                Return True
        End Select
    End Function


    ''' <summary>
    ''' ReferenceOnly and PolicyLoad count here even though IsFinancial returns False for them.
    ''' </summary>
    Public Function IsNewPolicy() As Boolean
        Select Case mInvoiceCategory
            Case eInvoiceCategory.Renewal, eInvoiceCategory.NewBusiness, eInvoiceCategory.TransferRenewal,
                 eInvoiceCategory.ReferenceOnly, eInvoiceCategory.PolicyLoad
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function IsEndorsement() As Boolean
        Select Case mInvoiceCategory
            ' Adjustment is grouped with the extra and return premium categories.
            Case eInvoiceCategory.Endorsement, eInvoiceCategory.ExtraPremium, eInvoiceCategory.ReturnPremium, eInvoiceCategory.Adjustment
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function IsCancellation() As Boolean
        Select Case mInvoiceCategory
            ' CancelCancellation also counts as a cancellation.
            Case eInvoiceCategory.TransferLapse, eInvoiceCategory.LapseAdvice,
                 eInvoiceCategory.Cancellation, eInvoiceCategory.CancelCancellation,
                 eInvoiceCategory.EndorsementCancellation, eInvoiceCategory.MidTermCancellation,
                 eInvoiceCategory.NewBusinessCancellation, eInvoiceCategory.EndTermCancellation
                Return True

            Case Else
                Return False
        End Select
    End Function


    Public ReadOnly Property Description() As String
        Get
            Select Case mInvoiceCategory
                Case eInvoiceCategory.Renewal
                    Return "Renewal"

                Case eInvoiceCategory.NewBusiness
                    Return "New business"

                Case eInvoiceCategory.TransferRenewal
                    Return "Transfer renewal"

                Case eInvoiceCategory.ExtraPremium
                    Return "Extra premium"

                Case eInvoiceCategory.ReturnPremium
                    Return "Return premium"

                Case eInvoiceCategory.TransferLapse
                    Return "Transfer lapse"

                Case eInvoiceCategory.LapseAdvice
                    Return "Lapse advice"

                Case eInvoiceCategory.Cancellation
                    Return "Cancellation"

                Case eInvoiceCategory.Endorsement
                    Return "Endorsement"

                Case eInvoiceCategory.Adjustment
                    Return "Adjustment"

                Case eInvoiceCategory.Quote
                    Return "Quote"

                Case eInvoiceCategory.CancelCancellation
                    Return "Cancel a cancellation"

                Case eInvoiceCategory.EndorsementCancellation
                    Return "Endorsement cancellation"

                Case eInvoiceCategory.MidTermCancellation
                    Return "Mid term cancellation"

                Case eInvoiceCategory.NewBusinessCancellation
                    Return "New business cancellation"

                Case eInvoiceCategory.NewBusinessQuote
                    Return "New business quote"

                Case eInvoiceCategory.RenewalQuote
                    Return "Renewal quote"

                Case eInvoiceCategory.ReferenceOnly
                    Return "Reference only"

                Case eInvoiceCategory.PolicyLoad
                    Return "Policy load (no balances)"

                Case eInvoiceCategory.EndTermCancellation
                    Return "End term cancellation"

                ' NotApplicable has no case of its own, so it falls here and gives "", as unnamed
                ' values do.
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Overloads Function Equals(ByVal rhs As strInvoiceCategory) As Boolean Implements IEquatable(Of strInvoiceCategory).Equals
        ' rhs must not be Nothing, because its field is read directly.
        Return mInvoiceCategory = rhs.mInvoiceCategory
    End Function

    Public Overloads Overrides Function Equals(ByVal rhs As Object) As Boolean
        ' TypeOf is False for Nothing, so this overload returns False rather than throwing.
        Return TypeOf rhs Is strInvoiceCategory AndAlso Equals(CType(rhs, strInvoiceCategory))
    End Function

    Public Shared Operator =(ByVal lhs As strInvoiceCategory, ByVal rhs As strInvoiceCategory) As Boolean
        ' lhs must not be Nothing, because Equals is called on it.
        Return lhs.Equals(rhs)
    End Operator

    Public Shared Operator <>(ByVal lhs As strInvoiceCategory, ByVal rhs As strInvoiceCategory) As Boolean
        Return Not lhs.Equals(rhs)
    End Operator


    Public ReadOnly Property Sql As String Implements ISqlValue.Sql
        Get
            ' For example, EndorsementCancellation gives "24".
            Return CInt(mInvoiceCategory).ToString()
        End Get
    End Property

    Public Shared Narrowing Operator CType(ByVal rhs As Integer) As strInvoiceCategory
        ' There is no range check, so any integer, such as 5, becomes an instance.
        Return New strInvoiceCategory(CType(rhs, eInvoiceCategory))
    End Operator

End Class
