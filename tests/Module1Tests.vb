' Runs the Postinstall program's entry point against a temporary install folder and an encrypted
' password in the registry, then inspects the data files it writes. The constructor runs before
' each test, saving the old registry values and setting the test ones. Dispose restores those
' values and deletes both the temporary folder and the data folder. Data file paths are read by
' reflection from private shared fields of Module1.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit

Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run in declaration order, so Program must come before the DataFile calls
    ''' that read from it.
    ''' </summary>
    Private ReadOnly Program As Assembly = GetType(Crypto).Assembly
    Private ReadOnly Common As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Private ReadOnly SchemesFile As String = DataFile("sSchemesFile1")
    Private ReadOnly UsersFile As String = DataFile("sUsersFile1")
    Private ReadOnly InstallPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly OldInstallPath As Object
    Private ReadOnly OldInsP As Object

    Public Sub New()
        Directory.CreateDirectory(InstallPath)
        OldInstallPath = SetValue(Registry.LocalMachine, "Software\ACT\Install", "InstallPath", InstallPath)
        OldInsP = SetValue(Registry.CurrentUser, "Software\ACT", "InsP", Crypto.EncryptString("secret"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SetValue(Registry.LocalMachine, "Software\ACT\Install", "InstallPath", OldInstallPath)
        SetValue(Registry.CurrentUser, "Software\ACT", "InsP", OldInsP)
        Directory.Delete(InstallPath, True)
        ' Keeps only the first folder below Common: with Common X and a data file X\A\B\f, the
        ' whole X\A tree is deleted.
        Dim folder As String = Common & "\" & SchemesFile.Substring(Common.Length + 1).Split("\"c)(0)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
    End Sub

    Private Function DataFile(ByVal name As String) As String
        Return Program.GetType("Postinstall.Module1").GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    Private Shared Function SetValue(ByVal root As RegistryKey, ByVal keyName As String, ByVal name As String, ByVal value As Object) As Object
        Using key As RegistryKey = root.CreateSubKey(keyName)
            ' Returns the previous value, or Nothing when it is absent. Passing Nothing back later
            ' deletes the value, which restores the absent state.
            SetValue = key.GetValue(name)
            If value Is Nothing Then key.DeleteValue(name, False) Else key.SetValue(name, value)
        End Using
    End Function

    <Fact>
    Public Sub MainWritesBothDataFilesWithThePasswordEncryptedAgain()
        AppDomain.CurrentDomain.ExecuteAssembly(Program.Location)

        For Each f As String In {SchemesFile, UsersFile}
            Using reader As New BinaryReader(File.OpenRead(f))
                Assert.Equal("secret", Crypto.DecryptString(reader.ReadString()))
                Assert.Equal("", reader.ReadString())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MainWritesNothingWhereADataFileExists()
        Dim plugins As String = InstallPath & "\Plugins"
        ' Each pass creates exactly one empty file. It is either a path under InstallPath\Plugins
        ' that mirrors the data file's place below Common, or the data file itself. Substring
        ' keeps the leading backslash.
        For Each existing As String In {plugins & SchemesFile.Substring(Common.Length), plugins & UsersFile.Substring(Common.Length), UsersFile, SchemesFile}
            Directory.CreateDirectory(New FileInfo(existing).DirectoryName)
            File.WriteAllText(existing, "")

            AppDomain.CurrentDomain.ExecuteAssembly(Program.Location)

            For Each f As String In {SchemesFile, UsersFile}
                Assert.True(f = existing OrElse Not File.Exists(f), existing)
            Next
            Assert.Equal(0L, New FileInfo(existing).Length)
            ' Deleted so the next pass starts with no existing file.
            File.Delete(existing)
        Next
    End Sub

End Class
