' Numbers user security levels; TransactionEntry is 15, out of declaration order.
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient

Public Enum eSecurityLevel
    Disabled = 0
    Enquiry = 1
    TransactionEntry = 15
    DataEntry = 2
    Supervisor = 3
    Manager = 4
    Administrator = 5
    Support = 6
End Enum
