' Shared helpers for the web service: folder paths, SQL quoting, text-to-number parsing, image
' bytes, name joining, ISO and XSD date text, an odometer-style alphanumeric sequence, and XML
' error replies. The module fields hold system options and a user ID shared by every caller in the
' process. Each SmartOfficeValidationErrorMessage overload builds a status fragment and a Messages
' fragment in separate clsXmlDocument objects, then grafts their root elements into an
' EISMessageResponse envelope. Sequence calls SequenceChar from the rightmost character leftward
' so carries ripple like an odometer.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml

Public Module modCommon

    ''' <summary>
    ''' The backslashes make '-' and ':' literal, so the current culture's date and time separators
    ''' are never substituted.
    ''' </summary>
    Public Const ISO_DATE_FORMAT As String = "yyyy\-MM\-dd"
    Public Const ISO_TIME_FORMAT As String = "HH\:mm\:ss"
    Public Const XSD_DATETIME_FORMAT As String = "yyyy\-MM\-ddTHH\:mm\:ss"

    ''' <summary>
    ''' Read by the string overload of SmartOfficeValidationErrorMessage, so it must be assigned
    ''' before that call or a NullReferenceException follows.
    ''' </summary>
    Public gSystemOptions As clsSystemOptions

    Public gWBSmartOfficeOptions As clsWBSmartOfficeOptions

    Public gUserID As Integer

    ''' <summary>
    ''' No separator is inserted before "Data", so the path relies on BaseDirectory already ending
    ''' with one.
    ''' </summary>
    Public Function GetLedgersFolder() As String
        Return AppDomain.CurrentDomain.BaseDirectory & "Data"
    End Function

    ''' <summary>
    ''' Null or empty input gives "" rather than "\", so a missing folder never becomes a root path;
    ''' "C:\Data" becomes "C:\Data\" and "C:\Data\" is returned unchanged.
    ''' </summary>
    Public Function Slash(ByVal folderPath As String) As String
        If String.IsNullOrEmpty(folderPath) Then
            Return ""
        Else
            If folderPath(folderPath.Length - 1) = "\"c Then
                Return folderPath
            Else
                Return folderPath & "\"
            End If
        End If
    End Function

    Public Function ForwardSlash(ByVal folderPath As String) As String
        If String.IsNullOrEmpty(folderPath) Then
            Return ""
        Else
            If folderPath(folderPath.Length - 1) = "/"c Then
                Return folderPath
            Else
                Return folderPath & "/"
            End If
        End If
    End Function

    ''' <summary>
    ''' Embedded quotes are doubled, so O'Neil becomes 'O''Neil' and a null or empty value becomes
    ''' ''.
    ''' </summary>
    Public Function SQLQuote(ByVal text As String) As String
        Return "'" & SafeQuote(text) & "'"
    End Function

    Public Function SafeQuote(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then
            Return ""
        Else
            Return text.Replace("'", "''")
        End If
    End Function

    ''' <summary>
    ''' True maps to -1, the integer value of a VB True.
    ''' </summary>
    Public Function SQLBoolean([bool] As Boolean) As String
        Return If(bool, "-1", "0")
    End Function

    ''' <summary>
    ''' Midpoints round away from zero: 2.345 gives 2.35 and -2.345 gives -2.35, where the default
    ''' banker's rounding would give 2.34.
    ''' </summary>
    Public Function Round2(ByVal amount As Decimal) As Decimal
        Return Math.Round(amount, 2, MidpointRounding.AwayFromZero)
    End Function

    Public Function BytesToImage(ByVal bytes() As Byte) As Image
        If bytes Is Nothing Then Return Nothing
        ' The image reads from its stream for as long as it lives, so the stream is left open.
        Return Image.FromStream(New MemoryStream(bytes))
    End Function

    ''' <summary>
    ''' The output is always PNG, whatever format the image was loaded from.
    ''' </summary>
    Public Function ImageToBytes(ByVal image As Image) As Byte()
        If image Is Nothing Then Return Nothing
        Using ms As New MemoryStream
            image.Save(ms, ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Spaces, commas, '$' and '%' are removed before parsing, so "$1,234.50" gives 1234.50 and
    ''' "12%" gives 12 (not 0.12). Text that still fails to parse gives 0, because TryParse sets the
    ''' value to zero on failure.
    ''' </summary>
    Public Function TextToDecimal(ByVal text As String) As Decimal

        If String.IsNullOrEmpty(text) Then Return 0D

        Dim value As Decimal

        text = text.Replace(" ", "")
        text = text.Replace(",", "")
        text = text.Replace("$", "")
        text = text.Replace("%", "")

        Decimal.TryParse(text, value)

        Return value

    End Function

    ''' <summary>
    ''' Goes through the decimal parse, so "2.5" gives 3 and "-2.5" gives -3; values outside the
    ''' Int32 range make Decimal.ToInt32 throw OverflowException.
    ''' </summary>
    Public Function TextToInteger(ByVal text As String) As Integer
        Return RoundInteger(TextToDecimal(text))
    End Function

    Public Function RoundInteger(ByVal value As Decimal) As Integer
        Return Decimal.ToInt32(Math.Round(value, 0, MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>
    ''' Lets the compiler infer T from the argument instead of spelling it out in New strMaybe(Of
    ''' T).
    ''' </summary>
    Public Function NewMaybe(Of T)(ByVal value As T) As strMaybe(Of T)
        Return New strMaybe(Of T)(value)
    End Function

    ''' <summary>
    ''' The match ignores case but accepts only these four spellings, so any other text, "true"
    ''' included, gives False. A null argument throws on ToLower.
    ''' </summary>
    Public Function TextToBoolean(ByVal text As String) As Boolean
        Select Case text.ToLower
            Case "y", "yes", "-1", "1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function ErrorMessage(ByVal errorString As String) As XmlDocument

        Dim document As New clsXmlDocument

        With document
            .NewElement("Error", String.Empty).NewTextElement("Message", errorString, "", False, True)
        End With

        Return document.Document

    End Function

    Public Function SmartOfficeValidationErrorMessage(Optional ByVal invalidOfficeID As Boolean = False) As XmlDocument

        Dim document As New clsXmlDocument
        Dim statusDoc As New clsXmlDocument
        Dim messages As New clsXmlDocument

        clsSmartOfficeClient.InsertStatus(SmartOfficeError.Exception, statusDoc)

        With document
            With .NewElement("EISMessageResponse", "http://tempuri.org/")
                .NewTextElement("MessageId", NewUuid(), "", False, True)
                .NewTextElement("MessageDateTime", XSDDateFormat(Now), "", False, True)
                With .NewElement("SenderSystemInformation", "")
                    .NewTextElement("SystemVendorName", "", "", False, True)
                    .NewTextElement("VendorUniqueID", "", "", False, True)
                    .NewTextElement("VendorProductName", "EvveLio", "", False, True)
                    .NewTextElement("VendorProductVersion", "", "", False, True)

                End With

                .NewTextElement("SenderId", clsSmartOfficeClient.SmartOfficeUrn("evvelio"), "", False, True)
                .NewTextElement("ReceiverId", clsSmartOfficeClient.SmartOfficeUrn("smartoffice"), "", False, True)
                .InsertElement(statusDoc.DocumentElement)

            End With
        End With

        messages.NewElement("Messages", "http://tempuri.org/")
        If invalidOfficeID Then
            clsSmartOfficeClient.InsertClientError(String.Empty, SmartOfficeError.Exception, "Invalid OfficeID", messages, "")
        Else
            clsSmartOfficeClient.InsertClientError(String.Empty, SmartOfficeError.Exception, "Error connecting to ledger", messages, "")
        End If

        document.DocumentElement.InsertElement(messages.DocumentElement)

        Return document.Document

    End Function

    ''' <summary>
    ''' Unlike the Boolean overload, this one fills the vendor fields from gSystemOptions and from a
    ''' freshly constructed clsWBSmartOfficeOptions, not from gWBSmartOfficeOptions.
    ''' </summary>
    Public Function SmartOfficeValidationErrorMessage(ByVal errorString As String) As XmlDocument

        Dim document As New clsXmlDocument
        Dim statusDoc As New clsXmlDocument
        Dim messages As New clsXmlDocument

        Dim smartOfficeOptions As New clsWBSmartOfficeOptions

        clsSmartOfficeClient.InsertStatus(SmartOfficeError.Exception, statusDoc)

        With document
            With .NewElement("EISMessageResponse", "http://tempuri.org/")
                .NewTextElement("MessageId", NewUuid(), "", False, True)
                .NewTextElement("MessageDateTime", XSDDateFormat(Now), "", False, True)
                With .NewElement("SenderSystemInformation", "")
                    .NewTextElement("SystemVendorName", gSystemOptions.BrokerName, "", False, True)
                    .NewTextElement("VendorUniqueID", smartOfficeOptions.VendorID, "", False, True)
                    .NewTextElement("VendorProductName", "EvveLio", "", False, True)
                    .NewTextElement("VendorProductVersion", gSystemOptions.EvveLioVersion, "", False, True)
                End With

                .NewTextElement("SenderId", clsSmartOfficeClient.SmartOfficeUrn("evvelio"), "", False, True)
                .NewTextElement("ReceiverId", clsSmartOfficeClient.SmartOfficeUrn("smartoffice"), "", False, True)
                .InsertElement(statusDoc.DocumentElement)

            End With
        End With

        messages.NewElement("Messages", "http://tempuri.org/")
        clsSmartOfficeClient.InsertClientError(String.Empty, SmartOfficeError.Exception, errorString, messages, "")
        document.DocumentElement.InsertElement(messages.DocumentElement)

        Return document.Document

    End Function

    ''' <summary>
    ''' One static counter serves every caller. Interlocked.Decrement keeps concurrent calls from
    ''' getting the same value, so the results run -1, -2, -3 and so on.
    ''' </summary>
    Public Function GetNewID() As Integer

        Static id As Integer = 0

        Return Threading.Interlocked.Decrement(id)

    End Function

    Public Function NewUuid() As String
        Return Guid.NewGuid().ToString
    End Function

    ''' <summary>
    ''' The offset suffix is taken from the moment of the call, not from vbDate.
    ''' </summary>
    Public Function XSDDateFormat(vbDate As Date) As String
        Return Format(vbDate, XSD_DATETIME_FORMAT) & GetTimeZoneIndicator()
    End Function

    ''' <summary>
    ''' Returns "Z" for a zero offset, "+hh:mm" for an offset ahead of UTC and "-hh:mm" for one
    ''' behind it. For example, a ten-hour offset gives "+10:00".
    ''' </summary>
    Public Function GetTimeZoneIndicator() As String
        Dim utcOffset As TimeSpan = DateTimeOffset.Now.Offset
        ' Both Hours and Minutes carry the offset's sign, so Abs is needed: an offset of minus
        ' five and a half hours gives Hours -5 and Minutes -30, with negative Ticks, and so
        ' "-05:30".
        If (utcOffset.Hours = 0 AndAlso utcOffset.Minutes = 0) Then
            Return "Z"
        End If
        Return If(utcOffset.Ticks > 0, "+", "-") + Math.Abs(utcOffset.Hours).ToString("00") + ":" + Math.Abs(utcOffset.Minutes).ToString("00")
    End Function

    Public Function SpaceToPercent(ByVal text As String) As String

        ' '%' is escaped before spaces, so the "%20" inserted for a space is not escaped again
        ' into "%2520"; "50% off" becomes "50%25%20off".
        Return Replace(Replace(text, "%", "%25"), " ", "%20")

    End Function

    ''' <summary>
    ''' VB's Trim turns Nothing into "", so null parts are tolerated. With title " Dr " and blank
    ''' names the result is "Dr"; with every part blank it is "".
    ''' </summary>
    Public Function GetFullName(ByVal title As String, ByVal firstName As String, ByVal lastName As String) As String

        Dim name As String = GetName(firstName, lastName)

        Dim trimmedTitle As String = Trim(title)

        If name.Length > 0 Then
            If trimmedTitle.Length > 0 Then
                Return trimmedTitle & " " & name
            Else
                Return name
            End If
        Else
            Return trimmedTitle
        End If


    End Function

    Public Function GetName(ByVal firstName As String, ByVal lastName As String) As String

        Dim name1 As String = Trim(firstName)
        Dim name2 As String = Trim(lastName)

        If name1.Length > 0 Then
            If name2.Length > 0 Then
                Return name1 & " " & name2
            Else
                Return name1
            End If
        Else
            Return name2
        End If

    End Function

    ''' <summary>
    ''' CDate parses with the current culture and throws InvalidCastException on unparseable text;
    ''' the time of day is dropped.
    ''' </summary>
    Public Function GetNullableDate(ByVal HasDate As Boolean, ByVal dateValue As String) As Date?

        If HasDate Then
            If Not String.IsNullOrEmpty(dateValue) Then
                Return CDate(dateValue).Date
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Increments the character at 1-based position counter in place through the Mid statement.
    ''' Going past maxChar wraps it to minChar and returns False to signal a carry: "9" becomes ":",
    ''' which is above "9", so it resets to "0".
    ''' </summary>
    Public Function SequenceChar(ByRef inpStr As String, ByVal counter As Integer, ByVal minChar As String, ByVal maxChar As String) As Boolean

        SequenceChar = True
        Mid(inpStr, counter, 1) = Chr(Asc(Mid(inpStr, counter, 1)) + 1)

        If Mid(inpStr, counter, 1) > maxChar Then
            Mid(inpStr, counter, 1) = minChar
            SequenceChar = False
        End If

    End Function

    ''' <summary>
    ''' Worked examples: "A9" gives "B0"; "Z9" gives "A0" with isOverflow True; "A-9" gives "B-0",
    ''' because characters outside the three ranges are skipped without stopping the carry. An empty
    ''' string returns "" with no overflow.
    ''' </summary>
    Public Function Sequence(ByVal inputSeq As String, ByRef isOverflow As Boolean) As String

        Dim strSequence As String
        Dim lenValue As Integer
        Dim i As Integer

        strSequence = inputSeq
        isOverflow = False
        lenValue = Len(strSequence)

        For i = lenValue To 1 Step -1
            Dim value As String
            value = Mid(strSequence, i, 1)

            If value >= "0" AndAlso value <= "9" Then
                If SequenceChar(strSequence, i, "0", "9") Then
                    Exit For
                End If
            ElseIf value >= "A" AndAlso value <= "Z" Then
                If SequenceChar(strSequence, i, "A", "Z") Then
                    Exit For
                End If
            ElseIf value >= "a" AndAlso value <= "z" Then
                If SequenceChar(strSequence, i, "a", "z") Then
                    Exit For
                End If
            End If

            ' Reached at i = 1 only when no earlier position ended the loop, so the carry ran off
            ' the left end. A leading non-alphanumeric character therefore also flags overflow:
            ' "-9" gives "-0" with isOverflow True.
            If i = 1 Then
                isOverflow = True
            End If
        Next

        Return strSequence

    End Function

    Public Function FundMLDate(ByVal dateValue As DateTime) As String
        Return Format(dateValue, ISO_DATE_FORMAT)
    End Function

    Public Function FundMLCurrency(ByVal amount As Decimal) As String
        ' A leading zero and two decimals are always written: 5 gives "5.00" and 0.5 gives "0.50".
        Return Format(amount, "#0.00")
    End Function

End Module
