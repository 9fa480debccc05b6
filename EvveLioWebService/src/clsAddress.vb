''' <summary>
''' Reads the five parts of one address (two lines, city, postcode and state) from an XML element
''' supplied by the caller. The constructor stores the element and the address type, then
''' immediately fills five element paths: postal addresses use names with a "Postal" prefix, and
''' street addresses use the plain names. Each property looks up its path on every read and passes
''' "" as the default. An address type that matches neither case leaves all five paths unset
''' (Nothing).
''' </summary>
Public Class clsAddress

    Private mXML As clsXmlElement
    Private mAddressType As AddressType
    Private mAddress1Path As String
    Private mAddress2Path As String
    Private mCityPath As String
    Private mPostcodePath As String
    Private mStatePath As String
    Public Sub New(xml As clsXmlElement, type As AddressType)
        mXML = xml
        mAddressType = type
        InitialiseTypeVars()
    End Sub

    Public ReadOnly Property Address1 As String
        Get
            Return mXML.SelectText(mAddress1Path, "")
        End Get
    End Property

    Public ReadOnly Property Address2 As String
        Get
            Return mXML.SelectText(mAddress2Path, "")
        End Get
    End Property

    Public ReadOnly Property City As String
        Get
            Return mXML.SelectText(mCityPath, "")
        End Get
    End Property

    Public ReadOnly Property Postcode As String
        Get
            Return mXML.SelectText(mPostcodePath, "")
        End Get
    End Property

    Public ReadOnly Property State As String
        Get
            Return mXML.SelectText(mStatePath, "")
        End Get
    End Property

    Private Sub InitialiseTypeVars()
        Select Case mAddressType
            Case AddressType.Postal
                mAddress1Path = "PostalAddress1"
                mAddress2Path = "PostalAddress2"
                mCityPath = "PostalAddressCity"
                mPostcodePath = "PostalAddressPC"
                mStatePath = "PostalAddressState"
            Case AddressType.Street
                mAddress1Path = "Address1"
                mAddress2Path = "Address2"
                mCityPath = "City"
                mPostcodePath = "PostCode"
                mStatePath = "AddressState"
        End Select
    End Sub

End Class
