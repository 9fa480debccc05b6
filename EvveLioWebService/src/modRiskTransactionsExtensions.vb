Imports System.Runtime.CompilerServices


Public Module modRiskTransactionsExtensions

    <Extension> _
    Public Function ClientBalance(riskTrans As IEnumerable(Of clsRiskTransaction)) As Decimal
        ' Adds up each transaction's ClientBalance, and an empty sequence gives 0.
        Return riskTrans.Sum(Function(riskTran) riskTran.ClientBalance)
    End Function

    <Extension> _
    Public Function Premium(riskTrans As IEnumerable(Of clsRiskTransaction)) As clsPremium
        ' Totals each transaction's premium field by field through the clsPremium Sum extension.
        Return riskTrans.Sum(Function(riskTran) riskTran.Premium)
    End Function

End Module
