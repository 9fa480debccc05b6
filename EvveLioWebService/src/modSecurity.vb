Imports System.Security.Cryptography
Imports System.Text
Imports EvveLioNowClientWebService


Public Module modSecurity

    Private Const HASH_SIZE As Integer = 32
    Private Const ITERATIONS As Integer = 100000

    ''' <summary>
    ''' Returns the relevant hash of the given text.
    ''' </summary>
    ''' <param name="text">The plain text to hash.</param>
    ''' <param name="asUppercase">True to return the hash as hex in uppercase.</param>
    Public Function GetHash(text As String, method As HashMethod, asUppercase As Boolean) As String

        Dim data() As Byte = Encoding.Default.GetBytes(text)
        Dim hashAlgorithm As HashAlgorithm

        Select Case method
            Case HashMethod.MD5
                hashAlgorithm = MD5.Create
            Case HashMethod.SHA1
                hashAlgorithm = SHA1.Create
            Case Else
                Throw New clsAssert("Unexpected cryptographic hashing method.")
        End Select

        Dim result() As Byte = hashAlgorithm.ComputeHash(data)

        Dim b As Byte
        Dim builder As New StringBuilder
        For Each b In result
            If asUppercase Then
                builder.Append(b.ToString("X2"))
            Else
                builder.Append(b.ToString("x2"))
            End If
        Next

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Provides a hashed value of the given input and a salt.
    ''' </summary>
    ''' <param name="input">The string to hash.</param>
    ''' <param name="salt">The salt to hash with.</param>
    ''' <returns>A byte array containing the resulting hash.</returns>
    Public Function CreatePasswordHash(input As String, salt As Byte()) As Byte()

        ' PBKDF2 hashing of the input string (password).
        ' PCI-DSS requirements also dictate a minimum of 100,000 iterations.

        Dim pbkdf As New Rfc2898DeriveBytes(input, salt, ITERATIONS)
        Return pbkdf.GetBytes(HASH_SIZE)

    End Function

End Module
