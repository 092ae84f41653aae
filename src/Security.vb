' Turns strings into fixed-length Base64 digests for comparison or storage. Every function encodes
' its input as UTF-8, hashes it in one call, and Base64-encodes the digest. The keyed variants
' also use the UTF-8 bytes of Salt as the HMAC key. Nothing is kept between calls, and the same
' input always yields the same string.
Imports System.Security.Cryptography
Imports System.Text

Public Class Security

    ''' <summary>
    ''' Computes a one-way digest, not reversible encryption. MD5CryptoServiceProvider.Create
    ''' resolves to the shared MD5.Create, and its 16-byte digest becomes a 24-character string.
    ''' </summary>
    Public Shared Function EncryptStringMD5(ByVal PlainTextString As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(MD5CryptoServiceProvider.Create.ComputeHash(PlainText))
    End Function

    ''' <summary>
    ''' Changing Salt changes every output, so a value stored with one salt only matches a
    ''' recomputation with the same salt and the same function.
    ''' </summary>
    Public Shared Function EncryptStringHMACMD5(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(New HMACMD5(System.Text.Encoding.UTF8.GetBytes(Salt)).ComputeHash(PlainText))
    End Function

    Public Shared Function EncryptStringHMACSHA1(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(New HMACSHA1(System.Text.Encoding.UTF8.GetBytes(Salt)).ComputeHash(PlainText))
    End Function

    Public Shared Function EncryptStringHMACSHA256(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(New HMACSHA256(System.Text.Encoding.UTF8.GetBytes(Salt)).ComputeHash(PlainText))
    End Function

    ''' <summary>
    ''' The 48-byte digest divides evenly into Base64 groups, giving 64 characters with no padding.
    ''' </summary>
    Public Shared Function EncryptStringHMACSHA384(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(New HMACSHA384(System.Text.Encoding.UTF8.GetBytes(Salt)).ComputeHash(PlainText))
    End Function

    Public Shared Function EncryptStringHMACSHA512(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(New HMACSHA512(System.Text.Encoding.UTF8.GetBytes(Salt)).ComputeHash(PlainText))
    End Function

    ''' <summary>
    ''' RIPEMD-160 gives 20 bytes, so 28 characters, the same length as the SHA-1 variants.
    ''' </summary>
    Public Shared Function EncryptStringHMACRIPEMD160(ByVal PlainTextString As String, ByVal Salt As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(New HMACRIPEMD160(System.Text.Encoding.UTF8.GetBytes(Salt)).ComputeHash(PlainText))
    End Function

    ''' <summary>
    ''' Unkeyed: identical input text gives identical output across calls and processes, since no
    ''' salt enters the hash.
    ''' </summary>
    Public Shared Function EncryptStringSHA1(ByVal PlainTextString As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(SHA1CryptoServiceProvider.Create.ComputeHash(PlainText))
    End Function

    Public Shared Function EncryptStringSHA256(ByVal PlainTextString As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(SHA256CryptoServiceProvider.Create.ComputeHash(PlainText))
    End Function

    Public Shared Function EncryptStringSHA384(ByVal PlainTextString As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(SHA384CryptoServiceProvider.Create.ComputeHash(PlainText))
    End Function

    ''' <summary>
    ''' The 64-byte digest yields 88 characters, tied with the HMAC-SHA512 variant as the longest
    ''' output here.
    ''' </summary>
    Public Shared Function EncryptStringSHA512(ByVal PlainTextString As String) As String
        Dim PlainText As Byte() = System.Text.Encoding.UTF8.GetBytes(PlainTextString)
        Return Convert.ToBase64String(SHA512CryptoServiceProvider.Create.ComputeHash(PlainText))
    End Function


End Class
