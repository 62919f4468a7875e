' Turns a string into a fixed-length digest written as text, either as a plain hash (MD5, SHA-1,
' SHA-256, SHA-384, SHA-512) or as a keyed HMAC whose key is the UTF-8 bytes of the Salt argument.
' Every function takes the same three steps: it encodes the input as UTF-8, calls ComputeHash on a
' new provider instance, and formats the bytes with BitConverter.ToString. The functions share no
' state and can be called in any order. Each result is a one-way digest, so nothing here can
' recover the input.
Namespace QualityValidation
Public Module Security

    ''' <summary>
    ''' Returns 16 digest bytes as 47 characters: each byte becomes two upper-case hex digits, with
    ''' 15 hyphens between them.
    ''' </summary>
    Function EncryptStringMD5(ByVal PlainTextString As String) As String

        ' UTF-8 encoding makes the digest depend on the exact characters, so "é" and "e" hash
        ' differently. A Nothing input makes GetBytes throw ArgumentNullException before any
        ' hashing. An empty string still yields a full-length digest.
        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        ' BitConverter.ToString writes the bytes 0x0A, 0xFF as "0A-FF", so callers comparing
        ' results must keep the hyphens and the upper case.
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' The same input with a different Salt gives an unrelated digest, because Salt is used as the
    ''' HMAC key and is not appended to the input text.
    ''' </summary>
    Function EncryptStringHMACMD5(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        ' Under the HMAC standard, a key longer than the 64-byte MD5 block is hashed before it is
        ' used.
        Dim objProvider As System.Security.Cryptography.HMACMD5 = New System.Security.Cryptography.HMACMD5(System.Text.Encoding.UTF8.GetBytes(Salt))
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 20 bytes, shown as 59 characters.
    ''' </summary>
    Function EncryptStringHMACSHA1(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.HMACSHA1 = New System.Security.Cryptography.HMACSHA1(System.Text.Encoding.UTF8.GetBytes(Salt))
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 32 bytes, shown as 95 characters.
    ''' </summary>
    Function EncryptStringHMACSHA256(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.HMACSHA256 = New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(Salt))
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 48 bytes, shown as 143 characters. SHA-384 and SHA-512 HMAC use a 128-byte block, so
    ''' only a Salt longer than that is hashed first.
    ''' </summary>
    Function EncryptStringHMACSHA384(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.HMACSHA384 = New System.Security.Cryptography.HMACSHA384(System.Text.Encoding.UTF8.GetBytes(Salt))
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 64 bytes, shown as 191 characters.
    ''' </summary>
    Function EncryptStringHMACSHA512(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.HMACSHA512 = New System.Security.Cryptography.HMACSHA512(System.Text.Encoding.UTF8.GetBytes(Salt))
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' RIPEMD-160 gives 20 bytes, shown as 59 characters. That is the same length as the HMACSHA1
    ''' result, so the length alone can't tell the two apart.
    ''' </summary>
    Function EncryptStringHMACRIPEMD160(ByVal PlainTextString As String, ByVal Salt As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.HMACRIPEMD160 = New System.Security.Cryptography.HMACRIPEMD160(System.Text.Encoding.UTF8.GetBytes(Salt))
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Unkeyed, so equal inputs always give equal output: 20 bytes, shown as 59 characters.
    ''' </summary>
    Function EncryptStringSHA1(ByVal PlainTextString As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.SHA1Managed = New System.Security.Cryptography.SHA1Managed()
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 32 bytes, shown as 95 characters.
    ''' </summary>
    Function EncryptStringSHA256(ByVal PlainTextString As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.SHA256Managed = New System.Security.Cryptography.SHA256Managed()
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 48 bytes, shown as 143 characters.
    ''' </summary>
    Function EncryptStringSHA384(ByVal PlainTextString As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.SHA384Managed = New System.Security.Cryptography.SHA384Managed()
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function

    ''' <summary>
    ''' Returns 64 bytes, shown as 191 characters, the longest result in the module, matching
    ''' HMACSHA512.
    ''' </summary>
    Function EncryptStringSHA512(ByVal PlainTextString As String) As String

        Dim byteSource As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Dim objProvider As System.Security.Cryptography.SHA512Managed = New System.Security.Cryptography.SHA512Managed()
        Dim byteHash As Byte() = objProvider.ComputeHash(byteSource)
        Dim EncryptedString As String = System.BitConverter.ToString(byteHash)
        Return EncryptedString

    End Function


End Module

End Namespace
