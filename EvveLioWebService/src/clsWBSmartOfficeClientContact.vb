''' <summary>
''' Keeps the link between one client contact ID and its SmartOffice contact reference as a row of
''' the SmartOfficeClientContact table. The constructor loads the row for the given client contact
''' ID, if one exists. The setters mark the object dirty only when a value actually changes. Save
''' assigns an ID on the first save and then writes through Commit.
''' </summary>
Public Class clsWBSmartOfficeClientContact

  ''' <summary>
  ''' Stays True unless the constructor finds a row, so the first Save allocates a new ID.
  ''' </summary>
  Private mIsNew As Boolean = True
  Private mIsDirty As Boolean
  
  Private mSmartOfficeContactID As Integer
  Private mClientContactID As Integer
  Private mSmartOfficeContactReference As String
  
  Public ReadOnly Property IsNew As Boolean
    Get
      Return mIsNew
    End Get
  End Property
  Public ReadOnly Property IsDirty As Boolean
    Get
      Return mIsDirty
    End Get
  End Property

  Public ReadOnly Property SmartOfficeContactID As Integer
    Get
      Return mSmartOfficeContactID
    End Get
  End Property
  Public Property ClientContactID As Integer
    Get
      Return mClientContactID
    End Get
    Set(value As Integer)
      If mClientContactID <> value Then
        mClientContactID = value
        mIsDirty = True
      End If
    End Set
  End Property
  Public Property SmartOfficeContactReference As String
    Get
      Return mSmartOfficeContactReference
    End Get
    Set(value As String)
      If mSmartOfficeContactReference <> value Then
        mSmartOfficeContactReference = value
        mIsDirty = True
      End If
    End Set
  End Property
 
  Private ReadOnly Property SmartOfficeContactSQL As String
    Get
      Return "SELECT * FROM SmartOfficeClientContact WHERE ClientContactID = " & mClientContactID
    End Get
  End Property

  Public Sub New(Optional ByVal clientContactID As Integer = 0)

    mClientContactID = clientContactID
 
    Using rs As clsRecordset = OpenReadOnly(SmartOfficeContactSQL)
      If rs.EOF Then

      Else
        mSmartOfficeContactID = rs.IntegerField("ID")
        mClientContactID = rs.IntegerField("ClientContactID")
        mSmartOfficeContactReference = rs("SmartOfficeContactRef")
        mIsNew = False
      End If
    End Using

  End Sub

  Public Sub Save()
    ' Both flags are cleared even when nothing was written, so a second Save with no changes does
    ' no database work.
    If mIsNew Or mIsDirty Then
      If mIsNew Then
        mSmartOfficeContactID = GetNextID("SmartOfficeClientContact", "ID")
      End If
      Commit()
    End If
    mIsNew = False
    mIsDirty = False
  End Sub

  Private Sub Commit()
    Using rs As clsRecordset = OpenReadWrite(SmartOfficeContactSQL)
      With rs
        ' If a row for the client contact ID already exists, it is overwritten in place; otherwise
        ' a new row is added.
        If .EOF Then
          .AddNew()
        End If
        .IntegerField("ID") = mSmartOfficeContactID
        .IntegerField("ClientContactID") = mClientContactID
        .StringField("SmartOfficeContactRef") = mSmartOfficeContactReference
        .Update()
      End With
    End Using
  End Sub

End Class
