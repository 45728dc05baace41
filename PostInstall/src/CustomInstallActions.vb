' Custom installer actions that run around setup and removal of the product. After install and
' after uninstall, the code finds the development environment's executable in the registry and
' runs it with /RegServer through the Shell helper, which starts a hidden process and waits for it
' to exit. The after-install and before-uninstall handlers also read the .NET Framework and SDK
' install roots and build tool and assembly paths. Those paths use GetFrameworkVersion, which asks
' GetMostRecentFrameworkVersion for the newest 1.0 build listed in the registry and otherwise
' probes two fixed folder names. Missing registry keys and missing files are reported in message
' boxes titled with MessageCaption.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows.Forms
Namespace PostInstall

''' <summary>
''' RunInstaller(True) lets installer tooling find and create this class, so that it raises the
''' install and uninstall events handled below.
''' </summary>
<RunInstallerAttribute(True)> _
Public Class CustomInstallActions

    Inherits System.Configuration.Install.Installer

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Owned components are released only on an explicit Dispose, not during finalization, and
        ' the base installer is always disposed afterwards.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region
    ''' <summary>
    ''' Title of every message box this class shows, except the process-start failure in Shell.
    ''' </summary>
    Const MessageCaption As String = "Java Language Conversion Assistant Post-Install"
    Const ShellTimeout As Integer = 10000
    ''' <summary>
    ''' Empty entry point, so the assembly can be built as an executable; all real work runs through
    ''' the installer event handlers.
    ''' </summary>
    <STAThread()> Shared Sub Main()
    End Sub
    ''' <summary>
    ''' Runs after the installer has copied its files. It resolves framework and IDE paths from the
    ''' registry, then re-registers the IDE by running its executable with /RegServer.
    ''' </summary>
    Private Sub CustomInstallActions_AfterInstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterInstall
        'Extra steps that we need to take for the newly installed Everett QFE framework
#Region "ServicePack Framework"
        'This should NOT be necessary as we have a newer nvl.convet file than the baseline framework.
        'This code is being left in for future reference.
        Dim keyDotNetFramework As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NETFramework")
        Dim dotNetFrameworkInstallRoot As String
        Dim dotNetFrameworkSDKInstallRoot As String
        Dim strPathFile_sn As String
        Dim strPathFile_RegAsm As String
        If Not keyDotNetFramework Is Nothing Then
            dotNetFrameworkInstallRoot = CStr(keyDotNetFramework.GetValue("InstallRoot"))
            ' The empty default means a missing SDK root gives the relative path bin\sn.exe
            ' instead of an exception.
            dotNetFrameworkSDKInstallRoot = CStr(keyDotNetFramework.GetValue("sdkInstallRoot", ""))
            keyDotNetFramework.Close()
            strPathFile_sn = System.IO.Path.Combine(dotNetFrameworkSDKInstallRoot, "bin\sn.exe")
            ' The version folder comes from GetFrameworkVersion. If it returns "", the second
            ' argument becomes "\RegAsm.exe", which is rooted, so Path.Combine returns it
            ' unchanged and ignores the install root.
            strPathFile_RegAsm = System.IO.Path.Combine(dotNetFrameworkInstallRoot, GetFrameworkVersion(dotNetFrameworkInstallRoot) & "\RegAsm.exe")
        Else
            MessageBox.Show("Registry key HKLM\Software\Microsoft\.NETFramework could not be found", MessageCaption)
        End If
#End Region
        Dim keyVisualStudio As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\VisualStudio\7.0\Setup\VS")
        Dim VS7EnvironmentLocation As String
        Dim EnvironmentDirectory As String
        Dim ProductDir As String
        Dim strPathFile_Microsoft_JConvert_Extensions As String
        Dim strPathFile_Microsoft_VisualJava_UpgradeWizard As String
        Dim strPathFile_Microsoft_VisualStudio_ProjectConverters As String
        Dim strPathFile_Microsoft_VisualStudio_Converters_Interop As String
        Dim strPathFile_Microsoft_VisualJ_UpgradeEngineInterface As String
        If Not keyVisualStudio Is Nothing Then
            VS7EnvironmentLocation = CStr(keyVisualStudio.GetValue("VS7EnvironmentLocation"))
            EnvironmentDirectory = CStr(keyVisualStudio.GetValue("EnvironmentDirectory"))
            ProductDir = CStr(keyVisualStudio.GetValue("ProductDir"))
            keyVisualStudio.Close()
            ' The extension assembly lies under ProductDir; the other four assemblies lie in
            ' EnvironmentDirectory.
            strPathFile_Microsoft_JConvert_Extensions = Path.Combine(ProductDir, "JavaLanguageConversionAssistant\Microsoft.JConvert.Extensions.dll")
            strPathFile_Microsoft_VisualJava_UpgradeWizard = Path.Combine(EnvironmentDirectory, "Microsoft.VisualJava.UpgradeWizard.dll")
            strPathFile_Microsoft_VisualStudio_ProjectConverters = Path.Combine(EnvironmentDirectory, "Microsoft.VisualStudio.ProjectConverters.dll")
            strPathFile_Microsoft_VisualStudio_Converters_Interop = Path.Combine(EnvironmentDirectory, "Microsoft.VisualStudio.Converters.Interop.dll")
            strPathFile_Microsoft_VisualJ_UpgradeEngineInterface = Path.Combine(EnvironmentDirectory, "Microsoft.VisualJ.UpgradeEngineInterface.dll")
        Else
            MessageBox.Show("Registry key HKLM\Software\Microsoft\VisualStudio\7.0\Setup\VS not found", MessageCaption)
        End If
        ' If the key was missing, VS7EnvironmentLocation is still Nothing. File.Exists then
        ' returns False inside Shell, which shows a "could not be found" message instead of
        ' starting a process.
        Shell(VS7EnvironmentLocation, "", "/RegServer")
    End Sub

    ''' <summary>
    ''' After removal, the IDE is re-registered in the same way as after install, so it re-reads its
    ''' registration without the removed components.
    ''' </summary>
    Private Sub CustomInstallActions_AfterUninstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterUninstall
        Dim keyVisualStudio As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\VisualStudio\7.0\Setup\VS")
        Dim VS7EnvironmentLocation As String
        If Not keyVisualStudio Is Nothing Then
            VS7EnvironmentLocation = CStr(keyVisualStudio.GetValue("VS7EnvironmentLocation"))
            keyVisualStudio.Close()
        Else
            MessageBox.Show("Registry key HKLM\Software\Microsoft\VisualStudio\7.0\Setup\VS not found", MessageCaption)
        End If
        Shell(VS7EnvironmentLocation, "", "/RegServer")
    End Sub

    ''' <summary>
    ''' Runs before files are removed. It resolves the same framework and IDE paths as the install
    ''' handler but starts no process.
    ''' </summary>
    Private Sub CustomInstallActions_BeforeUninstall(ByVal sender As System.Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.BeforeUninstall
#Region "ServicePack Framework"
        'This should NOT be necessary as we have a newer nvl.convet file than the baseline framework.
        'This code is being left in for future reference.
        Dim keyDotNetFramework As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NETFramework")
        Dim dotNetFrameworkInstallRoot As String
        Dim dotNetFrameworkSDKInstallRoot As String
        Dim strPathFile_sn As String
        Dim strPathFile_RegAsm As String
        If Not keyDotNetFramework Is Nothing Then
            dotNetFrameworkInstallRoot = CStr(keyDotNetFramework.GetValue("InstallRoot"))
            dotNetFrameworkSDKInstallRoot = CStr(keyDotNetFramework.GetValue("sdkInstallRoot", ""))
            keyDotNetFramework.Close()
            strPathFile_sn = System.IO.Path.Combine(dotNetFrameworkSDKInstallRoot, "bin\sn.exe")
            ' The first GetFrameworkVersion call on this instance does the registry and directory
            ' lookup. Later calls that find a version return the cached value.
            strPathFile_RegAsm = System.IO.Path.Combine(dotNetFrameworkInstallRoot, GetFrameworkVersion(dotNetFrameworkInstallRoot) & "\RegAsm.exe")
            If File.Exists(strPathFile_RegAsm) = True Then
                strPathFile_RegAsm = System.IO.Path.Combine(dotNetFrameworkInstallRoot, GetFrameworkVersion(dotNetFrameworkInstallRoot) & "\RegAsm.exe")
            End If
        Else
            MessageBox.Show("Registry key HKLM\Software\Microsoft\.NETFramework could not be found", MessageCaption)
        End If
#End Region
        Dim keyVisualStudio As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\VisualStudio\7.0\Setup\VS")
        Dim VS7EnvironmentLocation As String
        Dim EnvironmentDirectory As String
        Dim ProductDir As String
        Dim strPathFile_Microsoft_JConvert_Extensions As String
        Dim strPathFile_Microsoft_VisualJava_UpgradeWizard As String
        Dim strPathFile_Microsoft_VisualStudio_ProjectConverters As String
        Dim strPathFile_Microsoft_VisualStudio_Converters_Interop As String
        Dim strPathFile_Microsoft_VisualJ_UpgradeEngineInterface As String
        If Not keyVisualStudio Is Nothing Then
            VS7EnvironmentLocation = CStr(keyVisualStudio.GetValue("VS7EnvironmentLocation"))
            EnvironmentDirectory = CStr(keyVisualStudio.GetValue("EnvironmentDirectory"))
            ProductDir = CStr(keyVisualStudio.GetValue("ProductDir"))
            keyVisualStudio.Close()
            strPathFile_Microsoft_JConvert_Extensions = Path.Combine(ProductDir, "JavaLanguageConversionAssistant\Microsoft.JConvert.Extensions.dll")
            strPathFile_Microsoft_VisualJava_UpgradeWizard = Path.Combine(EnvironmentDirectory, "Microsoft.VisualJava.UpgradeWizard.dll")
            strPathFile_Microsoft_VisualStudio_ProjectConverters = Path.Combine(EnvironmentDirectory, "Microsoft.VisualStudio.ProjectConverters.dll")
            strPathFile_Microsoft_VisualStudio_Converters_Interop = Path.Combine(EnvironmentDirectory, "Microsoft.VisualStudio.Converters.Interop.dll")
            strPathFile_Microsoft_VisualJ_UpgradeEngineInterface = Path.Combine(EnvironmentDirectory, "Microsoft.VisualJ.UpgradeEngineInterface.dll")
        Else
            MessageBox.Show("Registry key HKLM\Software\Microsoft\VisualStudio\7.0\Setup\VS not found", MessageCaption)
        End If
    End Sub
    ''' <summary>
    ''' Returns the framework version folder name. It tries the registry first, then checks whether
    ''' either of two known folders exists under strFrameworkDir, preferring the first.
    ''' </summary>
    Private Function GetFrameworkVersion(ByVal strFrameworkDir As String) As String
        ' A Static local in an instance method keeps its value per instance, so a found version is
        ' computed once. An empty result is not cached, and the lookup is repeated on the next
        ' call.
        Static mstrFrameworkVersion As String = ""
        If mstrFrameworkVersion <> "" Then
            GetFrameworkVersion = mstrFrameworkVersion
            Exit Function
        End If
        ' GetMostRecentFrameworkVersion has no declared return type, so it returns Object. CStr
        ' turns that into the version string, or "" when none is found.
        mstrFrameworkVersion = CStr(GetMostRecentFrameworkVersion())
        Dim strFrameworkPath As String
        If mstrFrameworkVersion = "" Then
            strFrameworkPath = Path.Combine(strFrameworkDir, "v1.0.3705")
            If Directory.Exists(strFrameworkPath) Then
                mstrFrameworkVersion = "v1.0.3705"
            Else
                strFrameworkPath = Path.Combine(strFrameworkDir, "v1.0.3328")
                If Directory.Exists(strFrameworkPath) Then
                    mstrFrameworkVersion = "v1.0.3328"
                End If
            End If
        End If
        ' Stays "" when neither the registry nor the two folder probes find a version.
        GetFrameworkVersion = mstrFrameworkVersion
    End Function

    ''' <summary>
    ''' Scans the framework setup subkeys for names shaped like vMAJOR.MINOR.BUILD and keeps the
    ''' highest numeric build where major is 1 and minor is 0. It returns the rebuilt name, or "" if
    ''' the key or any match is absent.
    ''' </summary>
    Private Function GetMostRecentFrameworkVersion()
        Dim keyDotNetFramework As RegistryKey
        Dim strMostRecentVersion As String = ""
        ' Splitting on both 'v' and '.' turns "v1.0.1234" into {"", "1", "0", "1234"}. The empty
        ' first element comes from the leading v.
        Dim asVersionDelimiter() As Char = {"v"c, "."c}
        Dim strSubKey As String
        Dim asSubKeys() As String
        Dim arrVersion As String()
        Dim arrMostRecentVersion As String()

        keyDotNetFramework = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\Full")
        If Not keyDotNetFramework Is Nothing Then
            asSubKeys = keyDotNetFramework.GetSubKeyNames
            ' Array.Sort compares strings, not numbers, so the winner is picked by the numeric
            ' CInt comparison, not by sort order.
            Array.Sort(asSubKeys)
            For Each strSubKey In asSubKeys
                arrVersion = strSubKey.Split(asVersionDelimiter, Int32.MaxValue)
                ' Only four-part splits are considered. "v1.1" gives three parts and "v1.0.1234.0"
                ' gives five, so both are skipped.
                If arrVersion.Length = 4 Then
                    If arrMostRecentVersion Is Nothing Then
                        If arrVersion(1) = "1" Then
                            If arrVersion(2) = "0" Then
                                arrMostRecentVersion = arrVersion
                            End If
                        End If
                    Else 'we've already found at least one version
                        If arrVersion(1) = "1" Then
                            If arrVersion(2) = "0" Then
                                ' CInt throws InvalidCastException if a build part is not numeric.
                                ' Because the test is >=, an equal build seen later replaces the
                                ' earlier one.
                                If CInt(arrVersion(3)) >= CInt(arrMostRecentVersion(3)) Then
                                    arrMostRecentVersion = arrVersion
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            keyDotNetFramework.Close()
            If Not arrMostRecentVersion Is Nothing Then
                ' Rebuilds the name from its parts, for example {"", "1", "0", "1234"} becomes
                ' "v1.0.1234".
                strMostRecentVersion = "v" & arrMostRecentVersion(1) & "." & arrMostRecentVersion(2) & "." & arrMostRecentVersion(3)
            End If
        End If
        GetMostRecentFrameworkVersion = strMostRecentVersion
    End Function

    ''' <summary>
    ''' Starts ShellEXE hidden, with optional options and an optional quoted assembly path, and
    ''' blocks until it exits. The executable must exist, and AssemblyName must be "" or an existing
    ''' file; otherwise only a message box is shown.
    ''' </summary>
    Private Sub Shell(ByVal ShellEXE As String, ByVal AssemblyName As String, ByVal CommandLineOptions As String)
        Dim startinfo As New ProcessStartInfo()
        Dim procCommand As Process
        If File.Exists(ShellEXE) = True Then
            If AssemblyName = "" OrElse File.Exists(AssemblyName) = True Then
                ' Options that are only whitespace count as empty. With options "/RegServer" and
                ' AssemblyName "", Arguments is "/RegServer". With an assembly C:\a b.dll, it
                ' becomes /RegServer "C:\a b.dll", where the quotes keep the space-containing path
                ' as one argument.
                If Trim(CommandLineOptions) <> "" Then
                    If AssemblyName <> "" Then
                        startinfo.Arguments = CommandLineOptions & " " & Chr(34) & AssemblyName & Chr(34)
                    Else
                        startinfo.Arguments = CommandLineOptions
                    End If
                Else
                    If AssemblyName <> "" Then
                        startinfo.Arguments = Chr(34) & AssemblyName & Chr(34)
                    Else
                        startinfo.Arguments = ""
                    End If
                End If
                startinfo.CreateNoWindow = True
                startinfo.FileName = ShellEXE
                ' Output redirection requires UseShellExecute to be False; CreateNoWindow also
                ' takes effect only in that mode.
                startinfo.UseShellExecute = False
                startinfo.ErrorDialog = False
                startinfo.RedirectStandardOutput = True

                Dim strOutput As String
                procCommand = System.Diagnostics.Process.Start(startinfo)
                If Not procCommand Is Nothing Then
                    ' WaitForExit has no timeout here, so the installer waits for as long as the
                    ' child process runs.
                    procCommand.WaitForExit()
                    strOutput = procCommand.StandardOutput.ReadToEnd()
                    procCommand.Close()
                Else
                    MessageBox.Show("Failed to start " & ShellEXE)
                End If
            Else
                MessageBox.Show(AssemblyName & " does not exist and could not be registered", MessageCaption)
            End If
        Else
            MessageBox.Show(ShellEXE & " could not be found", MessageCaption)
        End If
    End Sub
End Class
End Namespace
