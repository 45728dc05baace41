''' <summary>
''' The installer's jobs through Mono's installutil, and the framework version rule. All write the
''' same HKLM keys, so they stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    Const FrameworkKey = "Software\Microsoft\.NETFramework"
    Const SetupKey = "SOFTWARE\Microsoft\NET Framework Setup"
    Const VisualStudioKey = "Software\Microsoft\VisualStudio"
    ''' <summary>
    ''' Each test gets its own random folder, because xunit builds a new instance of the class per
    ''' test; the folder is not created here.
    ''' </summary>
    ReadOnly InstallRoot As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ''' <summary>
    ''' Points both framework roots at InstallRoot, and points the Visual Studio 7.0 environment
    ''' location at the ide.sh script in Stubs, so the installer's /RegServer call can be seen in
    ''' stderr.
    ''' </summary>
    Public Sub New()
        Using key = Registry.LocalMachine.CreateSubKey(FrameworkKey)
            key.SetValue("InstallRoot", InstallRoot)
            key.SetValue("sdkInstallRoot", InstallRoot)
        End Using
        Using key = Registry.LocalMachine.CreateSubKey(VisualStudioKey & "\7.0\Setup\VS")
            key.SetValue("VS7EnvironmentLocation", Path.Combine(Stubs, "ide.sh"))
            key.SetValue("EnvironmentDirectory", InstallRoot)
            key.SetValue("ProductDir", InstallRoot)
        End Using
    End Sub

    ''' <summary>
    ''' Passing False lets a missing key tree be skipped without an error, and the folder is removed
    ''' only if a test created it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name In {FrameworkKey, SetupKey, VisualStudioKey}
            Registry.LocalMachine.DeleteSubKeyTree(name, False)
        Next
        If Directory.Exists(InstallRoot) Then Directory.Delete(InstallRoot, True)
    End Sub

    <Theory>
    <InlineData("App.exe", "OnAfterInstall")>
    <InlineData("/u App.exe", "OnAfterUninstall")>
    Public Sub InstallAndUninstallRunTheEnvironmentWithRegServer(arguments As String, handler As String)
        ' With "/u", installutil uninstalls instead of installing; stdout must name the matching
        ' handler and stderr must show ide.sh run with /RegServer.
        Dim result = RunMono("/usr/lib/mono/4.5/installutil.exe " & arguments)
        Assert.Contains(handler, result.Out)
        Assert.Contains("ide.sh /RegServer", result.Err)
        ' A machine with the runtime but no SDK has no sdkInstallRoot.
        Using key = Registry.LocalMachine.OpenSubKey(FrameworkKey, True)
            key.DeleteValue("sdkInstallRoot")
        End Using
        ' With sdkInstallRoot removed, the same run must still reach ide.sh.
        Assert.Contains("ide.sh /RegServer", RunMono("/usr/lib/mono/4.5/installutil.exe " & arguments).Err)
    End Sub

    Private Function FrameworkVersion() As String
        ' GetFrameworkVersion is a private instance method, so reflection is used to call it on a
        ' fresh instance with InstallRoot.
        Dim method = GetType(PostInstall.CustomInstallActions).GetMethod("GetFrameworkVersion", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CStr(method.Invoke(New PostInstall.CustomInstallActions(), {InstallRoot}))
    End Function

    <Fact>
    Public Sub FrameworkVersionIsTheNewestV10BuildElseAnInstalledFolder()
        Dim names = {"v1.0.3705", "v1.0.10000", "v1.1.4322"}
        For Each name In names
            Registry.LocalMachine.CreateSubKey(SetupKey & "\Full\" & name).Close()
        Next
        ' The expected result skips v1.1 and requires the build to be compared as a number: 10000
        ' beats 3705, although as text "3705" sorts after "10000".
        Assert.Equal("v1.0.10000", FrameworkVersion())

        For Each name In names
            Registry.LocalMachine.DeleteSubKey(SetupKey & "\Full\" & name)
        Next
        ' With no setup keys and no version folders, the result is an empty string.
        Assert.Equal("", FrameworkVersion())
        Directory.CreateDirectory(Path.Combine(InstallRoot, "v1.0.3328"))
        Assert.Equal("v1.0.3328", FrameworkVersion())
        Directory.CreateDirectory(Path.Combine(InstallRoot, "v1.0.3705"))
        ' With both folders present, v1.0.3705 is chosen over v1.0.3328.
        Assert.Equal("v1.0.3705", FrameworkVersion())
    End Sub
End Class
