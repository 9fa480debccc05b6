' Declares ISqlValue, exposing a read-only Sql string, and RecordsetColumnType, which numbers
' column kinds 0 to 5.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Data.SqlClient

Public Interface ISqlValue
    ReadOnly Property Sql() As String
End Interface

Public Enum RecordsetColumnType
    [String] = 0
    [Integer] = 1
    [Double] = 2
    [Boolean] = 3
    [Date] = 4
    Binary = 5
End Enum
