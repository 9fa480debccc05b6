''' <summary>
''' Defines the read-only fields of one contact as a message carries it, for derived classes to
''' supply; clsSOClient exposes a sequence of these.
''' </summary>
Public MustInherit Class clsSOClientContact
  Public MustOverride ReadOnly Property ContactID As Integer
  ''' <summary>
  ''' Unlike the Integer ContactID, this ID is a String, and DateOfBirth is text as well.
  ''' </summary>
  Public MustOverride ReadOnly Property SOContactID As String
  Public MustOverride ReadOnly Property Surname As String
  Public MustOverride ReadOnly Property FirstName As String
  Public MustOverride ReadOnly Property Salutation As String
  Public MustOverride ReadOnly Property Position As String
  Public MustOverride ReadOnly Property DateOfBirth As String
  Public MustOverride ReadOnly Property PhoneNo As String
  Public MustOverride ReadOnly Property FaxNo As String
  Public MustOverride ReadOnly Property MobileNo As String
  Public MustOverride ReadOnly Property EmailAddress As String
  Public MustOverride ReadOnly Property ContactKey As String
  Public MustOverride ReadOnly Property PrimaryContact As Boolean
End Class
