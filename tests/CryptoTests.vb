' Round-trip tests for Crypto. They cover the shared string methods, the instance file methods and
' the ROT13 method, including empty and non-ASCII input.
Imports System.IO
Imports Xunit

Public Class CryptoTests

    <Fact>
    Public Sub EncryptStringThenDecryptStringGiveBackTheText()
        Dim encrypted As String = Crypto.EncryptString("Pass word 123")

        Assert.NotEqual("Pass word 123", encrypted)
        Assert.Equal("Pass word 123", Crypto.DecryptString(encrypted))
        ' Empty input gives empty output in both directions, with no ciphertext produced.
        Assert.Equal("", Crypto.EncryptString(""))
        Assert.Equal("", Crypto.DecryptString(""))
        Dim accented As String = "Gr" & ChrW(252) & ChrW(223) & "e " & ChrW(8364)
        Assert.Equal(accented, Crypto.DecryptString(Crypto.EncryptString(accented)))
    End Sub

    <Fact>
    Public Sub EncryptFileThenDecryptFileGiveBackTheBytes()
        Dim plain As String = Path.GetTempFileName()
        Dim encrypted As String = Path.GetTempFileName()
        Dim decrypted As String = Path.GetTempFileName()
        Dim bytes(999) As Byte
        For i As Integer = 0 To bytes.Length - 1
            ' The bytes cycle from 0 to 255 and repeat, so every byte value appears in the
            ' 1000-byte plaintext.
            bytes(i) = i Mod 256
        Next
        Try
            File.WriteAllBytes(plain, bytes)
            ' Both outputs are first filled with 5000 zero bytes, which is longer than the
            ' plaintext. The equality check on decrypted then passes only if DecryptFile leaves no
            ' longer old tail behind.
            Dim stale(4999) As Byte
            File.WriteAllBytes(encrypted, stale)
            File.WriteAllBytes(decrypted, stale)
            Dim c As New Crypto
            c.EncryptFile(plain, encrypted)
            c.DecryptFile(encrypted, decrypted)

            Assert.NotEqual(bytes, File.ReadAllBytes(encrypted))
            Assert.Equal(bytes, File.ReadAllBytes(decrypted))
        Finally
            File.Delete(plain)
            File.Delete(encrypted)
            File.Delete(decrypted)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptDecryptRot13TurnsLettersBy13Places()
        Dim c As New Crypto

        Assert.Equal("NOPZabcm 1-!", c.EncryptDecryptRot13("ABCMnopz 1-!"))
        Assert.Equal("Hello, World", c.EncryptDecryptRot13(c.EncryptDecryptRot13("Hello, World")))
        ' Characters outside A-Z and a-z pass through unchanged.
        Assert.Equal("Tr" & ChrW(252) & "a " & ChrW(937), c.EncryptDecryptRot13("Ge" & ChrW(252) & "n " & ChrW(937)))
    End Sub

End Class
