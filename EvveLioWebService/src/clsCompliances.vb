' Holds the clsCompliance items for one mode and, optionally, one parent. The public constructor
' runs the mode's parent query and builds each item from its ID. Add keeps the list in descending
' date order, and the Max properties read the first item, so they rely on that order. Save,
' FinaliseSave and IsDirty each go through every item in list order.
Option Explicit On
Option Strict Off

Public Class clsCompliances
    Implements IEnumerable(Of clsCompliance)

    Private ReadOnly mMode As strComplianceMode
    Private ReadOnly mCompliances As New List(Of clsCompliance)

    Public ReadOnly Property Mode As strComplianceMode
        Get
            Return mMode
        End Get
    End Property

    Public Sub New(ByVal mode As strComplianceMode, Optional ByVal parentID As Integer = 0)
        mMode = mode

        ' Without a positive parent ID the collection stays empty and no query runs.
        If parentID <= 0 Then Exit Sub

        Dim prs = OpenReadOnly(mMode.SQLByParentID(parentID))
        While Not prs.EOF
            ' Each item is built from its ID alone. Items loaded here follow the query's row
            ' order, not the date order that Add keeps.
            Dim e As New clsCompliance(mode, prs.IntegerField(mMode.IDField))
            mCompliances.Add(e)
            prs.MoveNext()
        End While
        prs = Nothing
    End Sub

    Public ReadOnly Property IsDirty As Boolean
        Get
            For Each e In mCompliances
                If e.IsDirty Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Copies the mode and adds each item's Clone, so the copy has its own list rather than sharing
    ''' the original one.
    ''' </summary>
    Private Sub New(ByVal rhs As clsCompliances)
        mMode = rhs.mMode
        For Each e In rhs.mCompliances
            mCompliances.Add(e.Clone)
        Next
    End Sub

    Public ReadOnly Property MaxComplianceString As String
        Get
            Dim t As String = String.Empty
            ' The count check guards .Value, because MaxComplianceDate is Nothing on an empty
            ' list. For example, 5 March 2021 with version "2" gives "05/03/2021 - 2", and an
            ' empty list gives "".
            If mCompliances.Count <> 0 Then
                Dim d As Date = MaxComplianceDate.Value
                t = d.ToString("dd/MM/yyyy")
            End If

            If Not String.IsNullOrEmpty(MaxComplianceVersion) Then
                t = t & " - " & MaxComplianceVersion
            End If

            Return t
        End Get
    End Property

    Public ReadOnly Property MaxComplianceDate As Date?
        Get
            ' Index 0 is the latest date only while the list is in descending date order.
            If mCompliances.Count > 0 Then Return Me(0).ComplianceDate
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property MaxComplianceVersion As String
        Get
            If mCompliances.Count > 0 Then Return Me(0).Version
            Return String.Empty
        End Get
    End Property

    Default Public ReadOnly Property ItemByRow(ByVal row As Integer) As clsCompliance
        Get
            Return mCompliances(row)
        End Get
    End Property

    Public Sub RemoveByID(ByVal id As Integer)
        ' If no item has the ID, FindIndex returns -1 and RemoveAt throws
        ' ArgumentOutOfRangeException.
        mCompliances.RemoveAt(mCompliances.FindIndex(Function(e) e.ComplianceID = id))
    End Sub

    Public ReadOnly Property ItemByID(ByVal id As Integer) As clsCompliance
        Get
            ' Returns Nothing when no item matches.
            Return mCompliances.Find(Function(e) e.ComplianceID = id)
        End Get
    End Property

    Public Sub Save(ByVal parentID As Integer)
        For Each e In mCompliances
            e.Save(parentID)
        Next
    End Sub

    Public Sub FinaliseSave()
        For Each e In mCompliances
            e.FinaliseSave()
        Next
    End Sub

    Public Sub Add(ByVal compliance As clsCompliance)
        ' Inserts before the first item with an older date. For dates 10, 8, 5, adding 7 finds
        ' index 2 and gives 10, 8, 7, 5. Equal dates go after the existing ones, and if no item is
        ' older the new one is appended.
        Dim i As Integer = mCompliances.FindIndex(Function(e) e.ComplianceDate < compliance.ComplianceDate)
        If i <> -1 Then
            mCompliances.Insert(i, compliance)
            Exit Sub
        End If

        mCompliances.Add(compliance)
    End Sub

    Public Function Contains(ByVal compliance As clsCompliance) As Boolean
        For Each e In mCompliances
            ' Matches on date and version rather than ID; the non-short-circuit And evaluates both
            ' comparisons.
            If e.ComplianceDate = compliance.ComplianceDate And e.Version = compliance.Version Then Return True
        Next

        Return False
    End Function


    Public Function GetEnumerator() As IEnumerator(Of clsCompliance) Implements IEnumerable(Of clsCompliance).GetEnumerator
        Return mCompliances.GetEnumerator
    End Function

    Public Function GetEnumeratorNonGeneric() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
