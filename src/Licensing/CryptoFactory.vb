Imports System.Security.Cryptography

Namespace Licensing
Partial Friend Class CryptoFactory
    Partial Friend Class ResourceLookup
        ''' <summary>
        ''' A new AES (Rijndael) algorithm; callers set the mode and pass key and iv.
        ''' </summary>
        Friend Shared Function CreateAlgorithm() As SymmetricAlgorithm
            Return Aes.Create()
        End Function

        ''' <summary>
        ''' MD5, 16 bytes: the key builders read up to byte 15 and LicenseCatalog checks MD5
        ''' signatures.
        ''' </summary>
        Friend Shared Function ComputeHash(ByVal data() As Byte) As Byte()
            Using hasher As MD5 = MD5.Create()
                Return hasher.ComputeHash(data)
            End Using
        End Function

        ''' <summary>
        ''' Decodes ASCII hexadecimal text, two characters a byte; other text throws.
        ''' </summary>
        Friend Shared Function FromHex(ByVal hex() As Byte) As Byte()
            Dim result(hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To result.Length - 1
                result(i) = Convert.ToByte(System.Text.Encoding.ASCII.GetString(hex, i * 2, 2), 16)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Encrypts the bytes under the product's cipher key and iv.
        ''' </summary>
        Friend Shared Function Transform(ByVal data() As Byte) As Byte()
            Dim algorithm As SymmetricAlgorithm = CreateAlgorithm()
            algorithm.Mode = CipherMode.CBC
            Using encryptor As ICryptoTransform = algorithm.CreateEncryptor(TrialLicenseProvider.CipherKey, TrialLicenseProvider.CipherIv)
                Return encryptor.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Function
    End Class
End Class
End Namespace
