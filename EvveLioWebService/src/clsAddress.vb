Public Class clsAddress

    Private mXML As clsXmlElement
    Private mAddressType As AddressType
    Private mAddress1 As String
    Private mAddress2 As String
    Private mCity As String
    Private mPostcode As String
    Private mState As String
    Public Sub New(xml As clsXmlElement, type As AddressType)
        mXML = xml
        mAddressType = type
        InitialiseTypeVars()
    End Sub

    Public ReadOnly Property Address1 As String
        Get
            Return mXML.SelectText(mAddress1, "")
        End Get
    End Property

    Public ReadOnly Property Address2 As String
        Get
            Return mXML.SelectText(mAddress2, "")
        End Get
    End Property

    Public ReadOnly Property City As String
        Get
            Return mXML.SelectText(mCity, "")
        End Get
    End Property

    Public ReadOnly Property Postcode As String
        Get
            Return mXML.SelectText(mPostcode, "")
        End Get
    End Property

    Public ReadOnly Property State As String
        Get
            Return mXML.SelectText(mState, "")
        End Get
    End Property

    Private Sub InitialiseTypeVars()
        Select Case mAddressType
            Case AddressType.Postal
                mAddress1 = "PostalAddress1"
                mAddress2 = "PostalAddress2"
                mCity = "PostalAddressCity"
                mPostcode = "PostalAddressPC"
                mState = "PostalAddressState"
            Case AddressType.Street
                mAddress1 = "Address1"
                mAddress2 = "Address2"
                mCity = "City"
                mPostcode = "PostCode"
                mState = "AddressState"
        End Select
    End Sub

End Class
