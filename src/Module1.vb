' Creates the initial data and users files on first run in the machine-wide application data
' folder. It stops if copies exist under the registry install path. Otherwise each file gets the
' current user's stored password, decrypted and then encrypted again with Crypto.
Imports System.IO
Imports Microsoft.Win32

Module Module1

    Dim CommonApplicationDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Dim sSchemesFile1 As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Fenmelix\Advanced Menu Management\Data.dat"
    Dim sUsersFile1 As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Fenmelix\Advanced Menu Management\Users.dat"
    Private sSchemesFile2 As String
    Private sUsersFile2 As String
    Private sPassword As String
    Dim Key As RegistryKey

    Public Sub Main()

        ' CreateSubKey creates the key if absent, so Key is set; a missing InstallPath yields
        ' Nothing and skips the plugin-folder check.
        Key = Registry.LocalMachine.CreateSubKey("Software\ACT\Install")
        Dim sPath As String = Key.GetValue("InstallPath", Nothing)

        Dim fSchemesFile1 As New FileInfo(sSchemesFile1)
        Dim fSchemesFile2 As FileInfo
        Dim fUsersFile1 As New FileInfo(sUsersFile1)
        Dim fUsersFile2 As FileInfo

        If Not sPath Is Nothing Then
            fSchemesFile2 = New FileInfo(sPath + "\Plugins\Fenmelix\Advanced Menu Management\Data.dat")
            fUsersFile2 = New FileInfo(sPath + "\Plugins\Fenmelix\Advanced Menu Management\Users.dat")
            If fSchemesFile2.Exists Then Exit Sub
            If fUsersFile2.Exists Then Exit Sub
        End If

        'If the data files already exist, exit.
        If Not fSchemesFile1.Exists Then
            If fUsersFile1.Exists Then Exit Sub
            Key = Registry.CurrentUser.CreateSubKey("Software\ACT")
            ' A missing InsP value gives an empty string, which both Crypto calls return
            ' unchanged.
            sPassword = Crypto.DecryptString(Key.GetValue("InsP", ""))
            fSchemesFile1.Directory.Create()
            WriteDataFile(sSchemesFile1)
            WriteDataFile(sUsersFile1)
        End If

    End Sub

    Private Sub WriteDataFile(ByVal [file] As String)
        Dim fs As FileStream
        Dim bw As BinaryWriter

        fs = New FileStream([file], FileMode.Create)
        bw = New BinaryWriter(fs)
        ' BinaryWriter prefixes each string with its length, so an empty string is stored as one
        ' zero byte.
        bw.Write(Crypto.EncryptString(sPassword))
        bw.Write("")
        bw.Flush()
        bw.Close()

    End Sub

End Module
