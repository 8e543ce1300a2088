Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Decrypts the database password that MyConnection receives: TripleDES with key and IV taken
''' from the SHA1 hash of the key string, the cipher bytes given as Base64 text and the plain text
''' as UTF-16.
''' </summary>
Public Class ClassCrypt

    Public Function DecryptData(cipherText As String, key As String) As String
        Dim hash() As Byte = SHA1.Create().ComputeHash(Encoding.Unicode.GetBytes(key))
        Using des As TripleDES = TripleDES.Create()
            Dim keyBytes(des.KeySize \ 8 - 1) As Byte
            Array.Copy(hash, keyBytes, Math.Min(hash.Length, keyBytes.Length))
            Dim ivBytes(des.BlockSize \ 8 - 1) As Byte
            Array.Copy(hash, ivBytes, ivBytes.Length)
            Dim cipherBytes() As Byte = Convert.FromBase64String(cipherText)
            Using decryptor = des.CreateDecryptor(keyBytes, ivBytes)
                Return Encoding.Unicode.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
            End Using
        End Using
    End Function

End Class
