' Declares two enumerations of explicitly numbered members. Declaration order differs from numeric
' order, and no number appears twice, even across both enumerations.
Option Strict On
Option Explicit On
Option Infer Off

Public Enum SequenceNumber
    Underwriter = 1
    Associate = 3
    IBATransaction = 12
    ''' <summary>
    ''' This member is declared among larger numbers, but only its explicit value 5 counts.
    ''' </summary>
    FundMLStandalone = 5
    Client = 6
    LedgerAlloc = 13
    Policy = 8

    ClientContact = 103
    UnderwriterContact = 104
    SubInterContact = 105
    ClientFSRAdvice = 106

    RiskTran = 30
    Risk = 33
    NabEftClient = 120
    NabEftSettlement = 121

    BPayInvoice = 108
    PaymentNumber = 111

    Claim = 18
    Invoice = 29

    Sale = 114
End Enum


Public Enum SequenceString
    InvoiceNumber = 45
    ClaimNumber = 100
    QuoteNumber = 101
    ReceiptNumber = 102
    ELinkClientNumber = 109
    SmartOfficeClientNumber = 110
End Enum
