Imports System.Security.Cryptography
Imports System.Text


Namespace QualityValidation
Public Module Security
#Region "  Methods used for security purposes - MD5, SHA, etc..  "

    'These are mathematical algorythms which can be used in conjunction
    'with a random salt and a database to store encrypted passwords for users.
    'Upon logging in again in the future the password entered is encrypted 
    'and compared to the value stored in the database. This method prevents
    'a well paid hacker from accessing the database administratively and
    'reading all the passwords in one place with your permission. Encryption
    'methods used below are one way only - the original text cannot 
    'be derived without having the original pass directly.

    'Non HMAC methods for encryption
    Public Function EncryptStringMD5(ByVal PlainTextString As String) As String
        Dim i_sha As MD5 = MD5.Create
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringSHA1(ByVal PlainTextString As String) As String
        Dim i_sha As SHA1 = SHA1.Create
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringSHA256(ByVal PlainTextString As String) As String
        Dim i_sha As SHA256 = SHA256.Create
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringSHA384(ByVal PlainTextString As String) As String
        Dim i_sha As SHA384 = SHA384.Create
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringSHA512(ByVal PlainTextString As String) As String
        Dim i_sha As SHA512 = SHA512.Create
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function

    'HMAC methods to encrypt with Salt value
    Public Function EncryptStringHMACMD5(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim i_sha As HMACMD5 = New HMACMD5(i_enc.GetBytes(Salt))
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringHMACSHA1(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim i_sha As HMACSHA1 = New HMACSHA1(i_enc.GetBytes(Salt))
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringHMACSHA256(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim i_sha As HMACSHA256 = New HMACSHA256(i_enc.GetBytes(Salt))
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringHMACSHA384(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim i_sha As HMACSHA384 = New HMACSHA384(i_enc.GetBytes(Salt))
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringHMACSHA512(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim i_sha As HMACSHA512 = New HMACSHA512(i_enc.GetBytes(Salt))
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function
    Public Function EncryptStringHMACRIPEMD160(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim i_sha As HMACRIPEMD160 = New HMACRIPEMD160(i_enc.GetBytes(Salt))
        Dim chrs() As Byte = i_enc.GetBytes(PlainTextString)
        Dim hash() As Byte = i_sha.ComputeHash(chrs)
        Return Convert.ToBase64String(hash)
    End Function

#End Region

End Module
End Namespace
