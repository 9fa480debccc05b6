''' <summary>
''' Defines the read-only shape of a client record as a message carries it, and leaves every value
''' to a derived class to supply. Callers read identity, contact details, addresses, compliance
''' dates, contact preferences and bank details from the properties. They call HasValue to tell a
''' field the message left out from one it set, because Boolean and Integer members always hold some
''' value. The client's contacts are exposed through ClientContacts.
''' </summary>
Public MustInherit Class clsSOClient

  Public MustOverride ReadOnly Property OfficeID As String
  ''' <summary>
  ''' This member and FSGDate, PrivacyDate, LOALARQDate, LOEDate and ElectronicDeliveryDate are all
  ''' typed as String, so any parsing or format check falls to the code that reads them.
  ''' </summary>
  Public MustOverride ReadOnly Property DateTime As String
  Public MustOverride ReadOnly Property ClientID As Integer
 
  Public MustOverride ReadOnly Property Code As String
  Public MustOverride ReadOnly Property Name As String

  Public MustOverride ReadOnly Property DoingBusinessAs As String
  Public MustOverride ReadOnly Property ABN As String
  Public MustOverride ReadOnly Property Telephone As String
  Public MustOverride ReadOnly Property Fax As String
  Public MustOverride ReadOnly Property Email As String
  Public MustOverride ReadOnly Property Web As String
  Public MustOverride ReadOnly Property ClientGroup As String
  Public MustOverride ReadOnly Property AccountManager As String
  Public MustOverride ReadOnly Property Associate As String
  ''' <summary>
  ''' Each Boolean flag that has a matching Val member is declared separately from it, and nothing
  ''' in this contract keeps the two consistent.
  ''' </summary>
  Public MustOverride ReadOnly Property CrossRefClient As Boolean
  Public MustOverride ReadOnly Property CrossRefClientVal As String

  Public MustOverride ReadOnly Property PostalAddress As clsAddress
  Public MustOverride ReadOnly Property StreetAddress As clsAddress

  Public MustOverride ReadOnly Property Activity As EntityActivity
  Public MustOverride ReadOnly Property Archivable As Boolean

  ''' <summary>
  ''' An Integer such as AnzsicCode still yields a number when the message leaves it out, so check
  ''' HasValue before treating it as given.
  ''' </summary>
  Public MustOverride ReadOnly Property AnzsicCode As Integer

  Public MustOverride ReadOnly Property ComplianceType As Compliance
  Public MustOverride ReadOnly Property FSGDate As String
  Public MustOverride ReadOnly Property FSGVersion As String
  Public MustOverride ReadOnly Property PrivacyDate As String
  Public MustOverride ReadOnly Property PrivacyVersion As String
  Public MustOverride ReadOnly Property LOALARQ As Boolean
  Public MustOverride ReadOnly Property LOALARQDate As String
  Public MustOverride ReadOnly Property LOE As Boolean
  Public MustOverride ReadOnly Property LOEDate As String
  Public MustOverride ReadOnly Property ASICType As ASIC

  Public MustOverride ReadOnly Property MarketingMaterial As Boolean
  Public MustOverride ReadOnly Property ContactByPhone As Boolean
  Public MustOverride ReadOnly Property ContactByPhoneVal As String
  Public MustOverride ReadOnly Property ContactByMail As Boolean
  Public MustOverride ReadOnly Property ContactByMailVal As String
  Public MustOverride ReadOnly Property ContactByEmail As Boolean
  Public MustOverride ReadOnly Property ContactByEmailVal As String
  Public MustOverride ReadOnly Property ContactBySms As Boolean
  Public MustOverride ReadOnly Property ContactBySmsVal As String

  Public MustOverride ReadOnly Property BankBranchNumber As String
  Public MustOverride ReadOnly Property AccountNumber As String
  Public MustOverride ReadOnly Property AccountName As String
  Public MustOverride ReadOnly Property ExtSysClientCode As String
  Public MustOverride ReadOnly Property ModifiedBy As String
  Public MustOverride ReadOnly Property ElectronicDeliveryDate As String

  ''' <summary>
  ''' True when the message gives a value for the named element. An update leaves the stored
  ''' value of a typed member alone when the message leaves it out.
  ''' </summary>
  Public MustOverride Function HasValue(elementName As String) As Boolean

  ''' <summary>
  ''' Typed as IEnumerable, so it offers no count or index, and callers that need either must copy
  ''' it to a list first.
  ''' </summary>
  Public MustOverride ReadOnly Property ClientContacts As IEnumerable(Of clsSOClientContact)

End Class
