''' <summary>
''' Represents one row of the Client table. The constructor loads it by ID, and the properties hold
''' its fields and raise a change flag only when a value really changes. Contacts, bank account, FSG
''' and privacy dates and the SmartOffice reference are built on first read from the current client
''' ID. Save saves the bank account, dates and SmartOffice reference only if they were built;
''' contacts are only ever loaded. Save then writes the row and audit entries when the client is new
''' or changed, and resets change tracking. Audit entries and IsDirty compare against the compliance
''' type, account manager, associate and both addresses as loaded.
''' </summary>
Public Class clsContacts
    Implements IEnumerable(Of clsContact)

    Public Sub New(clientID As Integer)
        ' A zero or negative ID gives an empty list with no primary.
        If clientID <= 0 Then Return

        Using rec = OpenReadOnly("SELECT * FROM ClientContact WHERE ClientID = " & clientID & " ORDER BY SortOrder, FirstName, LastName")
            With rec
                Do While Not .EOF
                    Dim contact = New clsContact(.IntegerField("ClientContactID"), rec)
                    mContacts.Add(contact)
                    ' Written to the field rather than the property, so loading sets the first
                    ' contact as primary without marking the list dirty, unlike Add.
                    If mContacts.Count = 1 Then mPrimaryID = contact.ContactID
                    .MoveNext()
                Loop
            End With
        End Using
    End Sub

    Private ReadOnly mContacts As List(Of clsContact) = New List(Of clsContact)
    Public Sub Add(contact As clsContact)
        mContacts.Add(contact)
        If mContacts.Count = 1 Then PrimaryID = contact.ContactID
    End Sub

    Private mIsDirty As Boolean
    Public ReadOnly Property IsDirty As Boolean
        Get
            If mIsDirty Then Return True
            ' The list also counts as changed when any single contact reports a change.
            Return mContacts.Any(Function(contact) contact.IsDirty)
        End Get
    End Property

    Private mPrimaryID? As Integer
    Public Property PrimaryID As Integer?
        Get
            Return mPrimaryID
        End Get
        Set(value As Integer?)
            If Equals(mPrimaryID, value) Then Return
            mPrimaryID = value
            mIsDirty = True
        End Set
    End Property

    Public Default ReadOnly Property ItemByID(id As Integer) As clsContact
        Get
            ' Returns Nothing when no contact has the ID, and the first match if several do.
            Return mContacts.FirstOrDefault(Function(contact) contact.ContactID = id)
        End Get
    End Property

    Public Sub RemoveByID(id As Integer)
        ' An ID not in the list makes FindIndex return -1, and RemoveAt then throws.
        mContacts.RemoveAt(mContacts.FindIndex(Function(contact) contact.ContactID = id))
        mIsDirty = True
        ' The primary is left alone unless the removed contact was the primary one.
        If Not mPrimaryID.HasValue OrElse (mPrimaryID.HasValue AndAlso mPrimaryID.Value <> id) Then Exit Sub

        If mContacts.Any Then
            mPrimaryID = mContacts.First.ContactID
        Else
            mPrimaryID = Nothing
        End If
    End Sub

#Region "Component"

    Public Function GetEnumerator() As IEnumerator(Of clsContact) Implements IEnumerable(Of clsContact).GetEnumerator
        Return mContacts.GetEnumerator()
    End Function

    Public Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

#End Region

End Class
