''' <summary>
''' Wraps a private two-value enum so callers can choose a mode only through the shared FSG and
''' Privacy properties, then derives table, column and SQL text from that mode. Table drives
''' IDField, and both feed the SQL builders; for example, Privacy gives table ClientPrivacy, id
''' column ClientPrivacyID, parent column ClientID and date column PrivacyDate.
''' </summary>
Public Structure strComplianceMode
    Private Enum ComplianceMode
        FSG
        Privacy
    End Enum

    ''' <summary>
    ''' A default structure value has mMode 0, the first enum member, so an uninitialised
    ''' strComplianceMode behaves as FSG.
    ''' </summary>
    Private ReadOnly mMode As ComplianceMode

    Private Sub New(mode As ComplianceMode)
        mMode = mode
    End Sub

    Public Shared ReadOnly Property FSG As strComplianceMode
        Get
            Return New strComplianceMode(ComplianceMode.FSG)
        End Get
    End Property

    Public Shared ReadOnly Property Privacy As strComplianceMode
        Get
            Return New strComplianceMode(ComplianceMode.Privacy)
        End Get
    End Property

    Public ReadOnly Property IsFSG As Boolean
        Get
            Return mMode = ComplianceMode.FSG
        End Get
    End Property

    Public ReadOnly Property IsPrivacy As Boolean
        Get
            Return mMode = ComplianceMode.Privacy
        End Get
    End Property

    Public ReadOnly Property Table As String
        Get
            Select Case mMode
                Case ComplianceMode.FSG
                    Return "ClientFSG"
                Case ComplianceMode.Privacy
                    Return "ClientPrivacy"
                Case Else
                    Throw New clsAssert("Unknown compliance mode")
            End Select
        End Get
    End Property

    Public ReadOnly Property IDField As String
        Get
            ' Appends "ID" to the table name, so FSG gives ClientFSGID.
            Return Table & "ID"
        End Get
    End Property

    Public ReadOnly Property ParentField As String
        Get
            Select Case mMode
                Case ComplianceMode.FSG, ComplianceMode.Privacy
                    Return "ClientID"
                Case Else
                    Throw New clsAssert("Unknown compliance mode")
            End Select
        End Get
    End Property

    Public ReadOnly Property DateField As String
        Get
            Select Case mMode
                Case ComplianceMode.FSG
                    Return "FSGDate"
                Case ComplianceMode.Privacy
                    Return "PrivacyDate"
                Case Else
                    Throw New clsAssert("Unknown compliance mode")
            End Select
        End Get
    End Property

    Public Function SQLByID(id As Integer) As String
        ' Selects every column of the one row whose id matches, for example Privacy with 3 gives
        ' "SELECT * FROM ClientPrivacy WHERE ClientPrivacyID = 3".
        Return "SELECT * FROM " & Table & " WHERE " & IDField & " = " & id
    End Function

    Public Function SQLByParentID(parentID As Integer) As String
        ' Returns only the id column, newest date first. Example: FSG with parent 7 gives "SELECT
        ' ClientFSGID FROM ClientFSG WHERE ClientID = 7 ORDER BY FSGDate DESC".
        Return "SELECT " & IDField & " FROM " & Table & " WHERE " & ParentField & " = " & parentID & " ORDER BY " & DateField & " DESC"
    End Function
End Structure
