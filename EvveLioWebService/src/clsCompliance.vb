''' <summary>
''' Holds one compliance record whose table name, ID, parent and date column names, and lookup SQL
''' all come from the strComplianceMode given at construction. A positive ID loads the matching row;
''' the one-argument constructor takes its ID from GetNewID. Save(newParentID) attaches the record
''' to a parent and fetches a fresh ID from GetNextID when the record is new. It writes through
''' Commit only if something changed. FinaliseSave then clears the new and dirty flags, so callers
''' run Save before FinaliseSave.
''' </summary>
Public Class clsCompliance

    Private mIsNew As Boolean
    Private mIsDirty As Boolean

    ''' <summary>
    ''' Fixed for the object's lifetime; every table and column name used to read and write comes
    ''' from it, apart from the Version column.
    ''' </summary>
    Private ReadOnly mMode As strComplianceMode

    Private mComplianceID As Integer
    Private mParentID As Integer

    Private mComplianceDate As Date = Today
    Private mVersion As String = ""


    Public ReadOnly Property IsNew() As Boolean
        Get
            Return mIsNew
        End Get
    End Property


    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return mIsDirty
        End Get
    End Property

    Public ReadOnly Property Mode() As strComplianceMode
        Get
            Return mMode
        End Get
    End Property

    Public Sub New(ByVal mode As strComplianceMode)
        Me.New(mode, GetNewID())

    End Sub

    Public Sub New(ByVal mode As strComplianceMode, id As Integer)

        Dim rs As clsRecordset

        mIsNew = True

        ' Zero is rejected, but negative IDs pass and skip the read, leaving a new object dated
        ' today with an empty version.
        If id = 0 Then Throw New clsAssert("Compliances may not have an ID of 0.")

        mMode = mode
        mComplianceID = id

        If id <= 0 Then Exit Sub

        rs = OpenReadOnly(mMode.SQLByID(mComplianceID))

        With rs
            If .EOF Then Exit Sub

            mComplianceID = .IntegerField(mMode.IDField)
            mParentID = .IntegerField(mMode.ParentField)

            mComplianceDate = .DateField(mMode.DateField)
            mVersion = .StringField("Version")

        End With

        ' Reached only when a row was read, so IsNew is False just for records found in the
        ' database.
        mIsNew = False

    End Sub

    Public ReadOnly Property ComplianceID As Integer
        Get
            Return mComplianceID
        End Get
    End Property

    Public Property ParentID As Integer
        Get
            Return mParentID
        End Get
        Private Set(value As Integer)
            If mParentID <> value Then
                mParentID = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property ComplianceDate As Date
        Get
            Return mComplianceDate
        End Get
        Set(value As Date)
            If mComplianceDate <> value Then
                mComplianceDate = value
                mIsDirty = True
            End If
        End Set
    End Property


    Public Property Version As String
        Get
            Return mVersion
        End Get
        Set(value As String)
            If mVersion <> value Then
                mVersion = value
                mIsDirty = True
            End If
        End Set
    End Property


    Public Sub Save(newParentID As Integer)

        ' Moving to a different parent counts as new, so a fresh ID is fetched and Commit writes
        ' under it; the row under the old ID is not touched. Example: loaded with parent 5,
        ' Save(7) gets a new ID and writes a row for parent 7.
        If ParentID <> newParentID Then mIsNew = True
        ParentID = newParentID
        Dim hasChanges As Boolean = mIsNew OrElse mIsDirty

        If mIsNew Then
            mComplianceID = GetNextID(mMode.Table, mMode.IDField)
        End If

        If hasChanges Then Commit()

    End Sub
    ''' <summary>
    ''' The flags stay set after Save, so a second Save before this call would fetch another ID and
    ''' write again.
    ''' </summary>
    Public Sub FinaliseSave()
        mIsNew = False
        MakeClean()
    End Sub


    Public Sub MakeClean()
        mIsDirty = False
    End Sub


    Public Sub Commit()
        ' The ParentID setter is private, so a new record gets a valid parent only through Save,
        ' which must run before any direct Commit.
        If mComplianceID <= 0 Then Throw New clsAssert("Compliance ID is not greater than zero.")
        If mParentID <= 0 Then Throw New clsAssert("Compliance parent ID is not greater than zero.")

        Using rs As clsRecordset = OpenReadWrite(mMode.SQLByID(mComplianceID))
            With rs
                ' Inserts when no row has this ID and otherwise updates.
                If .EOF Then .AddNew()

                .IntegerField(mMode.IDField) = mComplianceID
                .IntegerField(mMode.ParentField) = mParentID
                .NullableDateField(mMode.DateField) = mComplianceDate

                .StringField("Version") = mVersion
                .Update()
            End With
        End Using
    End Sub

    Public Function Clone() As clsCompliance
        Clone = New clsCompliance(mMode)
        Clone.CopyFrom(Me)

    End Function


    ''' <summary>
    ''' The mode is read-only and is not copied, so the target keeps its own mode; Clone passes the
    ''' source's mode to the constructor for that reason.
    ''' </summary>
    Public Sub CopyFrom(ByVal rhs As clsCompliance)
        With rhs
            mIsDirty = .mIsDirty
            mIsNew = .mIsNew
            mComplianceID = .mComplianceID
            mParentID = .mParentID

            mComplianceDate = .mComplianceDate
            mVersion = .mVersion
        End With
    End Sub


End Class
