''' <summary>
''' Encrypts and decrypts files and strings with Triple DES through one shared provider whose key
''' and IV are set once by the shared constructor, so output from one method can be read back by its
''' counterpart. Each call takes a fresh encryptor or decryptor from that provider. The file methods
''' stream byte by byte through a CryptoStream and stop on the end-of-stream exception. The string
''' methods work through memory streams and Base64, and DecryptString drops the extra trailing byte
''' that EncryptString appends. The ROT13 routine shifts ASCII letters by 13 and is its own inverse.
''' </summary>
Public Class Crypto
    Shared mProvider As System.Security.Cryptography.TripleDESCryptoServiceProvider

    ''' <summary>
    ''' Runs once before any member is used; the 16-byte key gives two-key Triple DES, the 8-byte IV
    ''' matches the 64-bit block, and the default CBC mode and PKCS7 padding stay in place.
    ''' </summary>
    Shared Sub New()
        mProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider
        mProvider.Key = New Byte() {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8, &H9, &HA, &HB, &HC, &HD, &HE, &HF, &H10}
        mProvider.IV = New Byte() {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
    End Sub

    Public Sub EncryptFile(ByVal PlainFilePath As String, ByVal EncryptedFilePath As String)
        Dim msEncryptedStream As System.Security.Cryptography.ICryptoTransform = mProvider.CreateEncryptor
        Dim bPlainText As Byte
        Dim brFile As IO.BinaryReader = New IO.BinaryReader(IO.File.OpenRead(PlainFilePath))
        Dim fsFile As IO.FileStream = IO.File.Create(EncryptedFilePath)
        Dim csEncryptedStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(fsFile, msEncryptedStream, System.Security.Cryptography.CryptoStreamMode.Write)

        ' Any exception, including end of input, ends the loop; FlushFinalBlock then pads the last
        ' block, so 10 input bytes become 16 and 16 become 24.
        Try
            Do
                bPlainText = brFile.ReadByte
                csEncryptedStream.WriteByte(bPlainText)
            Loop
        Catch
            csEncryptedStream.FlushFinalBlock()
            csEncryptedStream.Flush()
        End Try

        csEncryptedStream.Close()
        brFile.Close()
    End Sub

    Public Sub DecryptFile(ByVal EncryptedFilePath As String, ByVal DecryptedFilePath As String)
        Dim bDecrypted As Byte
        Dim msEncryptedStream As System.Security.Cryptography.ICryptoTransform = mProvider.CreateDecryptor
        ' In Read mode the decryptor strips the padding, and closing brFile at the end also closes
        ' this stream and the encrypted file.
        Dim csEncryptedStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(IO.File.OpenRead(EncryptedFilePath), msEncryptedStream, System.Security.Cryptography.CryptoStreamMode.Read)
        Dim brFile As IO.BinaryReader = New IO.BinaryReader(csEncryptedStream)
        Dim bwFile As IO.BinaryWriter = New IO.BinaryWriter(IO.File.Create(DecryptedFilePath))

        Try
            Do
                bDecrypted = brFile.ReadByte
                bwFile.Write(bDecrypted)
            Loop
        Catch ex As IO.EndOfStreamException
            bwFile.Flush()
        End Try

        bwFile.Close()
        brFile.Close()
    End Sub

    Public Shared Function EncryptString(ByVal AString As String) As String
        ' Empty input comes back unchanged, so it round-trips through DecryptString as empty.
        If AString = String.Empty Then Return AString

        Dim msEncrypted As IO.MemoryStream
        Dim csEncrypted As System.Security.Cryptography.CryptoStream
        Dim swEncrypted As IO.StreamWriter
        Dim msEncryptedStream As System.Security.Cryptography.ICryptoTransform = mProvider.CreateEncryptor
        Dim bData() As Byte
        Dim EncryptedString As String

        Try
            msEncrypted = New IO.MemoryStream
            Try
                csEncrypted = New System.Security.Cryptography.CryptoStream(msEncrypted, msEncryptedStream, System.Security.Cryptography.CryptoStreamMode.Write)
                Try
                    swEncrypted = New IO.StreamWriter(csEncrypted)
                    swEncrypted.Write(AString)
                    swEncrypted.Flush()
                    ' FlushFinalBlock must follow the writer's Flush so the padded last block is
                    ' in the memory stream before it is read.
                    csEncrypted.FlushFinalBlock()
                    msEncrypted.Position = 0
                    ' ReDim sets the upper bound, so bData is one byte longer than the ciphertext
                    ' and ends in a zero; "abc" pads to 8 bytes, bData holds 9 and the Base64 text
                    ' is 12 characters.
                    ReDim bData(msEncrypted.Length)
                    msEncrypted.Read(bData, 0, msEncrypted.Length)
                    EncryptedString = Convert.ToBase64String(bData, 0, bData.Length)
                Finally
                    swEncrypted.Close()
                End Try
            Finally
                csEncrypted.Close()
            End Try
        Finally
            msEncrypted.Close()
        End Try

        Return EncryptedString
    End Function

    Public Shared Function DecryptString(ByVal AString As String) As String
        If AString = String.Empty Then Return AString

        Dim msReader As IO.MemoryStream
        Dim msEncryptedStream As System.Security.Cryptography.ICryptoTransform = mProvider.CreateDecryptor
        Dim csEncrypted As System.Security.Cryptography.CryptoStream
        Dim bCipherText As Byte()
        Dim DecryptedContent As String

        bCipherText = Convert.FromBase64String(AString)
        Try
            msReader = New IO.MemoryStream
            Try
                csEncrypted = New System.Security.Cryptography.CryptoStream(msReader, msEncryptedStream, System.Security.Cryptography.CryptoStreamMode.Write)
                ' Length - 1 skips the trailing zero byte that EncryptString adds, so only whole
                ' cipher blocks reach the decryptor.
                csEncrypted.Write(bCipherText, 0, bCipherText.Length - 1)
                csEncrypted.FlushFinalBlock()
                msReader.Position = 0
                Dim count As Integer = msReader.Length
                ReDim bCipherText(count - 1)
                msReader.Read(bCipherText, 0, count)
                ' UTF-8 matches the StreamWriter's default encoding used when encrypting.
                DecryptedContent = System.Text.Encoding.UTF8.GetString(bCipherText, 0, count)
            Finally
                csEncrypted.Close()
            End Try
        Finally
            msReader.Close()
        End Try

        Return DecryptedContent
    End Function

    Public Function EncryptDecryptRot13(ByVal sInputText As String) As String
        Dim i As Integer
        Dim sCharCode As String
        Dim sOutputText As String

        For i = 1 To sInputText.Length
            ' The code is held as a String and converted for each test and sum; 'N' is 78, plus 13
            ' is 91, which wraps to 65, 'A'.
            sCharCode = AscW(Mid$(sInputText, i, 1))
            If sCharCode >= 65 And sCharCode < 91 Then
                sCharCode = sCharCode + 13
                If sCharCode >= 91 Then sCharCode = sCharCode - 26
                sOutputText = sOutputText & Chr(sCharCode)
            ElseIf sCharCode >= 97 And sCharCode < 123 Then
                sCharCode = sCharCode + 13
                If sCharCode >= 123 Then sCharCode = sCharCode - 26
                sOutputText = sOutputText & Chr(sCharCode)
            Else
                ' Other characters are copied unchanged; for empty input the loop never runs and
                ' the result is Nothing.
                sOutputText = sOutputText & ChrW(sCharCode)
            End If
        Next

        EncryptDecryptRot13 = sOutputText
    End Function
End Class
