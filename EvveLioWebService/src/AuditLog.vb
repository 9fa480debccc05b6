' Declares the AuditLog enumeration. Its eleven members take implicit values 0 to 10 in
' declaration order, so inserting a member shifts every value after it.
Option Strict On
Option Explicit On
Option Infer Off

#Region "Automatic Audit Logging"

Public Enum AuditLog
    User
    Transaction
    Client
    Underwriter
    Associate
    Funder
    FSRADate
    Claim
    FSRAType
    BankAccount
    BulkUpdate
End Enum

#End Region
