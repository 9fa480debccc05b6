Imports System.Collections

''' <summary>
''' Can be used either to generate a list of risks for a client,
''' or to generate a list of risks currently on offer.
''' </summary>
Public Class clsRiskTransactions
    Implements Generic.IEnumerable(Of clsRiskTransaction)

    Private ReadOnly mRiskTrans As New Generic.List(Of clsRiskTransaction)

    Public Sub New(ByVal invoiceID As Integer)
        If invoiceID > 0 Then
            Dim rs As clsRecordset = OpenReadOnly(clsRiskTransaction.SqlByParentID(invoiceID))
            With rs
                While (Not .EOF)
                    Add(New clsRiskTransaction(rs))
                    .MoveNext()
                End While
            End With
        End If
    End Sub

    Public Sub Add(riskTran As clsRiskTransaction)
        mRiskTrans.Add(riskTran)
    End Sub

    Public Function GetEnumerator() As Generic.IEnumerator(Of clsRiskTransaction) Implements Generic.IEnumerable(Of clsRiskTransaction).GetEnumerator
        Return mRiskTrans.GetEnumerator
    End Function

    Public Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
