''' <summary>
''' Gives the rest of the program one shared database connection through module-level wrappers.
''' ConnectToDatabase must run first, because every other member goes through mConnection. Several
''' of those members read settings or registration flags with one-off queries. One routine hands out
''' the next value of a stored string sequence. A private region turns text into pairs of decimal
''' digits, and back again, by shifting character codes against a per-mode integer pattern.
''' </summary>
Public Module modDatabase

    ''' <summary>
    ''' Set only by ConnectToDatabase. Any call before that dereferences Nothing and throws a
    ''' NullReferenceException.
    ''' </summary>
    Private mConnection As clsConnection

    Public Sub ConnectToDatabase(ByVal dsn As String)
        Dim dsnPath As String

        ' Build the full path to our DSN.
        dsnPath = Slash(GetLedgersFolder) & dsn & ".dsn"

        mConnection = New clsConnection(dsnPath)
    End Sub

    Public Function CanConnectToServer() As Boolean
        Return mConnection.CanConnectToServer
    End Function

    Public Function OpenReadOnly(sql As String) As clsRecordset
        Return mConnection.OpenReadOnly(sql)
    End Function

    Public Function OpenReadWrite(sql As String) As clsRecordset
        Return mConnection.OpenReadWrite(sql)
    End Function

    Public Sub ExecuteSql(sql As String)
        mConnection.ExecuteSql(sql)
    End Sub

    Public ReadOnly Property IsRegisteredForDEFT() As Boolean
        Get
            Const BankTypeDEFT As Integer = 2
            ' Reads BankType from the recordset's current row and returns True only when it equals
            ' 2.
            Return (OpenReadOnly("SELECT BankType FROM Registration").IntegerField("BankType") = BankTypeDEFT)
        End Get
    End Property

    Public ReadOnly Property IsRegisteredForQlikSense() As Boolean
        Get
            Return (OpenReadOnly("SELECT QlikSense FROM Registration").IntegerField("QlikSense")) <> QlikSense.None
        End Get
    End Property


    Public ReadOnly Property GetDatabaseLedgerID() As String
        Get
            Dim rsDb As clsRecordset
            Dim idDb As Integer

            rsDb = OpenReadOnly("SELECT OptionValue FROM SystemOption WHERE OptionName = 'LEDGERNUMBER'")

            ' The stored text is converted to an integer and then padded to at least two digits,
            ' so 7 becomes "07" and 123 stays "123".
            idDb = TextToInteger(rsDb.StringField("OptionValue"))

            Return idDb.ToString("00")
        End Get
    End Property

    Public Function GetNextID(ByVal tableName As String, ByVal idFieldName As String) As Integer
        Return mConnection.GetNextID(tableName, idFieldName)
    End Function

    Public Function GetNextExternalClientID() As Integer
        Return mConnection.GetNextExternalClientID
    End Function

#Region "Low Level PeltaTec-Specific Encryption Routines"

    Friend Enum CryptoMode
        EID = 0
        FID = 1
    End Enum

    ''' <summary>
    ''' Each character's code has the pattern value for its position subtracted and is written as
    ''' two digits. A text of n characters therefore becomes 2n digits, which LameDecrypt reverses.
    ''' </summary>
    Friend Function LameEncrypt(ByVal text As String) As String

        Dim aEncodePattern() As Integer
        Dim szResult As Text.StringBuilder
        Dim iPosn As Integer
        Dim iCurr As Integer
        Dim iChar As Char

        If String.IsNullOrEmpty(text) Then Return ""

        aEncodePattern = GetEncryptionArray(CryptoMode.FID)

        szResult = New Text.StringBuilder(32)
        For iPosn = 0 To Len(text) - 1
            iChar = text.Chars(iPosn)
            ' The position wraps around the pattern with Mod, so text longer than the pattern
            ' reuses it from the start.
            iCurr = Asc(iChar) - aEncodePattern(iPosn Mod aEncodePattern.Length)

            ' A shifted code outside 0 to 99 would not fit in two digits, so it is rejected before
            ' any output is returned.
            If iCurr < 0 Or iCurr > 99 Then
                Throw New clsError("Cannot encrypt database password. It uses unusual characters.")
            End If

            szResult.Append(Format(iCurr, "00"))
        Next

        Return szResult.ToString

    End Function

    ''' <summary>
    ''' Expects an even-length string of digit pairs. Each pair is parsed and the pattern value for
    ''' that character's position is added back.
    ''' </summary>
    Friend Function LameDecrypt(ByVal text As String, ByVal mode As CryptoMode) As String

        Dim aEncodePattern() As Integer
        Dim szResult As Text.StringBuilder
        Dim iPosn As Integer
        Dim szPart As String
        Dim iChar As Char

        If String.IsNullOrEmpty(text) Then Return ""

        aEncodePattern = GetEncryptionArray(mode)

        szResult = New Text.StringBuilder(16)
        For iPosn = 0 To Len(text) - 1 Step 2
            szPart = text.Substring(iPosn, 2)
            ' Integer division binds tighter than Mod, so the pair at offset 4 uses pattern index
            ' 2, the same index LameEncrypt used for the third character.
            iChar = Chr(CInt(szPart) + aEncodePattern(iPosn \ 2 Mod aEncodePattern.Length))
            szResult = szResult.Append(iChar)
        Next

        Return szResult.ToString

    End Function

    ''' <summary>
    ''' Each call builds a new array. A mode that matches neither case throws.
    ''' </summary>
    Private Function GetEncryptionArray(mode As CryptoMode) As Integer()
        Select Case mode
            Case CryptoMode.EID
                Dim EID_PATTERN() As Integer = _
                        {30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, _
                         30}
                Return EID_PATTERN
            Case CryptoMode.FID
                Dim FID_PATTERN() As Integer = _
                        {30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, 30, _
                         30}
                Return FID_PATTERN
            Case Else
                Throw New clsAssert("Unknown encryption mode.")
        End Select
    End Function

#End Region

    Public Function SQLMod(ByVal column As String, ByVal modValue As Integer) As String
        Return mConnection.SQLMod(column, modValue)
    End Function


    Public Function GetNextSequenceString(sequenceID As SequenceString) As String

        Dim sResult As String = ""
        Dim sCurrValue As String = ""

        Dim bMaxReached As Boolean

        ' Using disposes the recordset even when Update or Sequence throws.
        Using rsSequenceString As clsRecordset = OpenReadWrite("SELECT * FROM SequenceString WHERE SequenceStringID = " & CType(sequenceID, Integer))
            With rsSequenceString
                ' When CurrentValue already equals MaxValue, the sequence wraps to MinValue
                ' without calling Sequence.
                If (.StringField("CurrentValue") = .StringField("MaxValue")) Then
                    bMaxReached = True
                Else
                    sCurrValue = .StringField("CurrentValue")
                    ' Sequence may also set bMaxReached, and in that case its result is replaced
                    ' by MinValue on the next line.
                    sResult = modCommon.Sequence(sCurrValue, bMaxReached)
                End If

                If bMaxReached Then sResult = .StringField("MinValue")
                ' The returned value is saved as the new CurrentValue, so the next call continues
                ' from it.
                .StringField("CurrentValue") = sResult
                .Update()
            End With

            Return sResult
        End Using
    End Function

End Module
