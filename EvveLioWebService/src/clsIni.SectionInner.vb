' Holds one named INI section, nested inside clsIni, as a key/value map. Both constructors compare
' keys with the invariant culture ignoring case, so a clone keeps the same lookup rules. The
' indexer treats a missing key and an empty value alike: reading either returns "", and assigning
' "" or Nothing removes the key, so no stored value is ever empty.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.Xml.Serialization
Imports System.Web.HttpUtility

Public NotInheritable Class clsIni

    Private NotInheritable Class clsIniSectionInner
        Inherits clsIniSection

        Private mName As String = ""
        Private mSection As Dictionary(Of String, String)

        Public Sub New(ByVal name As String)
            mName = name
            mSection = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        End Sub

        Private Sub New(ByVal rhs As clsIniSectionInner)
            mName = rhs.mName
            ' Copies the entries into a new dictionary, so later changes to a clone leave the
            ' source unchanged.
            mSection = New Dictionary(Of String, String)(rhs.mSection, StringComparer.InvariantCultureIgnoreCase)
        End Sub

        Public ReadOnly Property Clone() As clsIniSectionInner
            Get
                Return New clsIniSectionInner(Me)
            End Get
        End Property

        ''' <summary>
        ''' The name is not compared. Keys match ignoring case and values are compared with
        ''' &lt;&gt;, so {A=1} and {a=1} are equal, while different counts fail at once.
        ''' </summary>
        Public ReadOnly Property DictionaryEquals(ByVal rhs As clsIniSectionInner) As Boolean
            Get
                Dim rhsSection As Dictionary(Of String, String) = rhs.mSection
                If mSection.Keys.Count <> rhsSection.Keys.Count Then Return False
                For Each key As String In mSection.Keys
                    If Not rhsSection.ContainsKey(key) Then Return False
                    If mSection(key) <> rhsSection(key) Then Return False
                Next
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return mName
            End Get
        End Property

        Default Public Overrides Property Item(ByVal key As String) As String
            Get
                Dim value As String = ""
                mSection.TryGetValue(key, value)
                ' On a miss, TryGetValue sets value to Nothing, and appending "" turns that into
                ' "".
                Return value & ""
            End Get
            Set(ByVal rhs As String)
                If String.IsNullOrEmpty(rhs) Then
                    mSection.Remove(key)
                Else
                    mSection(key) = rhs
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property Keys() As IEnumerable(Of String)
            Get
                ' This is a live view of the dictionary's keys, so setting or clearing an item
                ' while enumerating it throws.
                Return mSection.Keys
            End Get
        End Property

        Public Overrides Function ContainsKey(ByVal key As String) As Boolean
            Return mSection.ContainsKey(key)
        End Function

    End Class

End Class
