Imports System.Runtime.CompilerServices


Public Module modPremiumExtensions

    ''' <summary>
    ''' Projects each item to its premium and totals the results with the overload below.
    ''' </summary>
    <Extension> _
    Public Function Sum(Of T)(items As IEnumerable(Of T), getPremiumFromItem As Func(Of T, clsPremium)) As clsPremium
        Dim transactions As IEnumerable(Of clsPremium) = items.Select(getPremiumFromItem)
        Return transactions.Sum()
    End Function

    <Extension> _
    Public Function Sum(premiums As IEnumerable(Of clsPremium)) As clsPremium
        Dim total As New clsPremium()
        For Each premium As clsPremium In premiums
            total.Add(premium)
        Next
        Return total
    End Function

End Module
