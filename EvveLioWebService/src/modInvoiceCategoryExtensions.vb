' Adds a clsRecordsetRow extension that reads an integer column and turns it into a
' strInvoiceCategory through that type's narrowing CType from Integer.
Option Explicit On

Public Module modInvoiceCategoryExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Function InvoiceCategoryField(ByVal row As clsRecordsetRow, ByVal name As String) As strInvoiceCategory
        Return CType(row.IntegerField(name), strInvoiceCategory)
    End Function

End Module
