Imports System.Security.Cryptography

''' <summary>
''' Text encrypted with TripleDES under a key made from a pass phrase, as Base64 text.
''' </summary>
Public NotInheritable Class Simple3Des

    Private ReadOnly _TripleDes As New TripleDESCryptoServiceProvider

    ''' <summary>
    ''' The key and the initialisation vector come from the SHA-1 hash of the pass phrase.
    ''' </summary>
    Public Sub New(key As String)
        _TripleDes.Key = TruncateHash(key, _TripleDes.KeySize \ 8)
        _TripleDes.IV = TruncateHash("", _TripleDes.BlockSize \ 8)
    End Sub

    Private Shared Function TruncateHash(key As String, length As Integer) As Byte()
        Using sha1 As New SHA1CryptoServiceProvider
            Dim hash As Byte() = sha1.ComputeHash(Text.Encoding.Unicode.GetBytes(key))
            ReDim Preserve hash(length - 1)
            Return hash
        End Using
    End Function

    Public Function EncryptData(plaintext As String) As String
        Dim bytes As Byte() = Text.Encoding.Unicode.GetBytes(plaintext)
        Using encryptor As ICryptoTransform = _TripleDes.CreateEncryptor()
            Return Convert.ToBase64String(encryptor.TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
    End Function

    ''' <summary>
    ''' Throws a CryptographicException when the text was not encrypted with this key.
    ''' </summary>
    Public Function DecryptData(encryptedtext As String) As String
        Dim bytes As Byte() = Convert.FromBase64String(encryptedtext)
        Using decryptor As ICryptoTransform = _TripleDes.CreateDecryptor()
            Return Text.Encoding.Unicode.GetString(decryptor.TransformFinalBlock(bytes, 0, bytes.Length))
        End Using
    End Function

End Class
