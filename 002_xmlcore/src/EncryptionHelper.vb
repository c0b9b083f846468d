Imports System.Linq
Imports System.Text

Imports System.Security.Cryptography
Imports System.Runtime.Caching
Imports System.IO
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Public Class EncryptionHelper

    ''' <summary>
    ''' Serialises obj to JSON with Json.NET and encrypts that text with Encrypt.
    ''' getDecryptObjectString reverses both steps when given the same key.
    ''' </summary>
    Public Shared Function getEncryptObjectString(obj As Object, encryptionKey As String) As String
        Dim ExportedData As String = JsonConvert.SerializeObject(obj)
        Return Encrypt(ExportedData, encryptionKey)
    End Function

    ''' <summary>
    ''' Any failure is swallowed and reported as False: bad Base64, a wrong key that fails the
    ''' padding check, or JSON that doesn't fit T. objectOutput is only assigned after both steps
    ''' succeed, so on False it keeps its incoming value.
    ''' </summary>
    Public Shared Function getDecryptObjectString(Of T)(encryptedString As String, encryptionKey As String, ByRef objectOutput As T) As Boolean

        Try
            Dim data As String = Decrypt(encryptedString, encryptionKey)
            objectOutput = JsonConvert.DeserializeObject(Of T)(data)
            Return True
        Catch ex As Exception
            'oh well didn't work... 
        End Try

        Return False
    End Function

    Public Shared Function CreateHash(value As String, salt As String) As String
        ' Only value is lowercased, not salt, so "Bob" and "bob" hash alike under the same salt.
        value = value.ToLower
        Using hasher As MD5 = MD5.Create()
            ' For value "Bob" and salt "x" the bytes hashed are "bob-x". ASCII encoding turns any
            ' non-ASCII character into "?".
            Dim byteArray() As Byte = Encoding.ASCII.GetBytes(value & "-" & salt)
            Dim hashBytes() As Byte = hasher.ComputeHash(byteArray)

            Dim s As New StringBuilder
            For n = 0 To hashBytes.Length - 1
                ' "X2" gives two uppercase hex digits per byte, so the result is 32 characters.
                s.Append(hashBytes(n).ToString("X2"))
            Next
            Return s.ToString
        End Using
    End Function

    Public Shared Function isHashValid(value As String, salt As String, hash As String) As Boolean
        ' The comparison is case-sensitive, so a hash stored in lowercase hex never matches
        ' CreateHash's uppercase output.
        Return hash = CreateHash(value, salt)
    End Function

    ''' <summary>
    ''' Text goes to UTF-8, then Triple DES with the key from processKey, then Base64. ECB uses no
    ''' IV, so the same input and key always give the same output, and Decrypt needs only the key.
    ''' </summary>
    Public Shared Function Encrypt(ByVal input As String, key As String) As String
        Dim utf8bytes As Byte() = Encoding.UTF8.GetBytes(input)
        Dim provider As New TripleDESCryptoServiceProvider()
        provider.Key = processKey(key)
        provider.Mode = CipherMode.ECB
        provider.Padding = PaddingMode.PKCS7
        Dim encryptedBytes() As Byte = provider.CreateEncryptor().TransformFinalBlock(utf8bytes, 0, utf8bytes.Length)

        provider.Clear()

        Return Convert.ToBase64String(encryptedBytes, 0, encryptedBytes.Length)
    End Function


    Public Shared Function Decrypt(ByVal input As String, ByVal key As String) As String
        ' Input that is not Base64 throws FormatException here, before any decryption.
        Dim encryptedBytes As Byte() = Convert.FromBase64String(input)
        Dim provider As New TripleDESCryptoServiceProvider()
        provider.Key = processKey(key)
        provider.Mode = CipherMode.ECB
        provider.Padding = PaddingMode.PKCS7
        Dim plainBytes() As Byte = provider.CreateDecryptor().TransformFinalBlock(encryptedBytes, 0, encryptedBytes.Length)

        provider.Clear()
        Return Encoding.UTF8.GetString(plainBytes)
    End Function

    ''' <summary>
    ''' Turns any key string into the 24 bytes Triple DES needs. It hashes the UTF-8 bytes with
    ''' SHA-512 (64 bytes) and keeps the first 24, so equal strings always give equal keys.
    ''' </summary>
    Private Shared Function processKey(Key As String) As Byte()
        Dim sha As New System.Security.Cryptography.SHA512CryptoServiceProvider()
        ' Hash the key.  
        Dim keyBytes As Byte() = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key))

        ' VB array bounds are upper bounds, so Byte(23) holds 24 bytes.
        Dim NewKey As Byte() = New Byte(23) {}
        Buffer.BlockCopy(keyBytes, 0, NewKey, 0, 24)
        keyBytes = NewKey

        Return keyBytes
    End Function 'processKey


End Class
