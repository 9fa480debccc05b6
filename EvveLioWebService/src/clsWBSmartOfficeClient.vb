' Maps a client ID to a SmartOfficeClient row that holds one reference string, looking the row up
' by ClientID rather than by its own ID. The constructor always queries, even for client 0, and
' clears IsNew only if a row is found. Save allocates an ID through GetNextID for a new object,
' writes through Commit only when the object is new or dirty, and then resets both flags.
Option Explicit On


Public Class clsWBSmartOfficeClient

    Private mIsNew As Boolean = True
    Private mIsDirty As Boolean

    Private mSmartOfficeClientID As Integer
    Private mClientID As Integer
    Private mSmartOfficeClientReference As String

    ''' <summary>
    ''' Because the lookup is keyed by ClientID, changing ClientID before Save makes Commit find or
    ''' insert the row for the new client.
    ''' </summary>
    Private ReadOnly Property SmartOfficeClientSQL As String
        Get
            Return "SELECT * FROM SmartOfficeClient " &
                   "WHERE ClientID = " & mClientID
        End Get
    End Property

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

    Public ReadOnly Property SmartOfficeClientID As Integer
        Get
            Return mSmartOfficeClientID
        End Get
    End Property

    Public Property ClientID As Integer
        Get
            Return mClientID
        End Get
        Set(value As Integer)
            If mClientID = value Then Exit Property
            mClientID = value
            mIsDirty = True
        End Set
    End Property

    Public Property SmartOfficeClientReference As String
        Get
            Return mSmartOfficeClientReference
        End Get
        Set(value As String)
            If mSmartOfficeClientReference = value Then Exit Property
            mSmartOfficeClientReference = value
            mIsDirty = True
        End Set
    End Property

    Public Sub New(Optional ByVal clientID As Integer = 0)
        mClientID = clientID
        Dim prs = OpenReadOnly(SmartOfficeClientSQL)
        If prs.EOF Then Exit Sub

        ' The ID column maps to SmartOfficeClientID.
        mSmartOfficeClientID = prs.IntegerField("ID")
        mClientID = prs.IntegerField("ClientID")
        mSmartOfficeClientReference = prs.StringField("SmartOfficeClientRef")

        prs = Nothing
        mIsNew = False
    End Sub

    Public Sub Save()
        ' Captured before the flags are reset, so either a new or a dirty object triggers the
        ' write.
        Dim changed As Boolean = mIsNew Or mIsDirty

        ' The ID is allocated only for a new object and must be set before Commit writes it.
        If mIsNew Then mSmartOfficeClientID = GetNextID("SmartOfficeClient", "ID")

        If changed Then Commit()

        mIsNew = False
        mIsDirty = False
    End Sub

    Private Sub Commit()
        Using prs As clsRecordset = OpenReadWrite(SmartOfficeClientSQL)
            With prs
                ' With no row for the client a row is added; otherwise the existing row is
                ' updated, including its ID column.
                If .EOF Then .AddNew()

                .IntegerField("ID") = mSmartOfficeClientID
                .IntegerField("ClientID") = mClientID
                .StringField("SmartOfficeClientRef") = mSmartOfficeClientReference

                .Update()
            End With
        End Using
    End Sub

End Class
