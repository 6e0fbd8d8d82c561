'Encrypts and decrypts a file in place with a symmetric algorithm chosen by name
'("Rijndael", "TripleDES"). The salt and IV come from the bytes of SaltIVFile,
'the key is derived from Password and the salt.
Public Class SampleCrypto
    Private algorithmName As String
    Public SaltIVFile As String
    Public Password As String
    Public SourceFileName As String

    Public Sub New(ByVal algorithmName As String)
        Me.algorithmName = algorithmName
    End Sub

    Public Sub EncryptFile()
        TransformFile(True)
    End Sub

    Public Sub DecryptFile()
        TransformFile(False)
    End Sub

    Private Sub TransformFile(ByVal encrypt As Boolean)
        Dim saltIV As Byte() = SHA512.Create().ComputeHash(File.ReadAllBytes(SaltIVFile))
        Using crypto As SymmetricAlgorithm = SymmetricAlgorithm.Create(algorithmName),
              keyMaker As New Rfc2898DeriveBytes(Password, saltIV.Take(32).ToArray, 1000)
            crypto.Key = keyMaker.GetBytes(crypto.KeySize \ 8)
            crypto.IV = saltIV.Skip(32).Take(crypto.BlockSize \ 8).ToArray
            Dim transform As ICryptoTransform = If(encrypt, crypto.CreateEncryptor(), crypto.CreateDecryptor())
            Dim data As Byte() = File.ReadAllBytes(SourceFileName)
            File.WriteAllBytes(SourceFileName, transform.TransformFinalBlock(data, 0, data.Length))
        End Using
    End Sub
End Class
