''' <summary>
''' sdkpia2.exe run as a process, with the shell32 stand-in on LD_LIBRARY_PATH and the HKCU value
''' that names the installation folder set by each test.
''' </summary>
Public Class Sdkpia2Tests
    Implements IDisposable

    Const SdkKey = "Software\Microsoft\Windows XP Media Center SDK"
    ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "SDK Installer"))
        ' Two subfolders make the installation folder exist and not be empty.
        Directory.CreateDirectory(Path.Combine(Folder, "Other"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(SdkKey, False)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Writes the location before every run, and puts Stubs on LD_LIBRARY_PATH so the library there
    ''' is loaded and prints what would be opened.
    ''' </summary>
    Private Function Run(location As String, arguments As String) As (Code As Integer, Out As String, Err As String)
        Using key = Registry.CurrentUser.CreateSubKey(SdkKey)
            key.SetValue("InstallationLocation", location)
        End Using
        Return RunMono("sdkpia2.exe " & arguments, "LD_LIBRARY_PATH", Stubs)
    End Function

    <Fact>
    Public Sub FinishInstallOpensTheInstallationFolder()
        Dim result = Run(Folder, "/finishInstall")
        ' Exactly one line with a Unix newline on stdout, nothing on stderr, and exit code 0.
        Assert.Equal((0, "ShellExecute: open " & Folder & vbLf, ""), result)
    End Sub

    <Fact>
    Public Sub OtherArgumentsOrAMissingFolderExitQuietly()
        ' The argument match is case-sensitive: "/FinishInstall" does nothing, just like no
        ' arguments or a folder that does not exist.
        For Each result In {Run(Folder, "/FinishInstall"), Run(Folder, ""), Run(Path.Combine(Folder, "missing"), "/finishInstall")}
            Assert.Equal((0, "", ""), result)
        Next
    End Sub
End Class
