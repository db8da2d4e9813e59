' Shows a first-run window with one install button per browser, first disabling or relabelling
' each button for a browser that is absent or already has the extension. On load it reads each
' browser's profile files for a fixed extension ID, and for Opera it also checks the registry and
' standard install paths. Clicking a button disables it and launches the bundled
' CTHostInstaller.exe for that browser, or restarts Firefox when the extension is present but
' Firefox is running. The field firefoxRestart carries that finding from the load step to the
' Firefox click handler. OnDisable unlocks the close button once every install button is disabled.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class FirstRun

    ''' <summary>
    ''' Set during load only when a Firefox profile lists the extension while a firefox process is
    ''' running; it switches the Firefox button from installing to restarting.
    ''' </summary>
    Private firefoxRestart As Boolean = False

    Public Enum DeviceCap
        VERTRES = 10
        DESKTOPVERTRES = 117
        LOGPIXELSY = 90
    End Enum

    <DllImport("gdi32.dll", EntryPoint:="GetDeviceCaps")> _
    Private Shared Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As Integer) _
    As Integer
    End Function

    Private Function GetScalingFactors() As Single

        Dim screenGraphics As Graphics = Graphics.FromHwnd(IntPtr.Zero)
        Dim desktop As IntPtr = screenGraphics.GetHdc()
        Dim LogicalScreenHeight As Integer = GetDeviceCaps(desktop, DeviceCap.VERTRES)
        Dim PhysicalScreenHeight As Integer = GetDeviceCaps(desktop, DeviceCap.DESKTOPVERTRES)
        Dim logicalDpiY As Integer = GetDeviceCaps(desktop, DeviceCap.LOGPIXELSY)
        Dim heightScale As Single = Convert.ToSingle(PhysicalScreenHeight) / Convert.ToSingle(LogicalScreenHeight)
        Dim dpiScale As Single = logicalDpiY / 96.0F
        If heightScale <> 1.0 Then Return heightScale
        Return dpiScale
    End Function

    ''' <summary>
    ''' Any exception inside the Try is swallowed, so the checks stop there, later browsers keep
    ''' their designer state, and the explicit OnDisable call is skipped.
    ''' </summary>
    Private Sub FirstRun_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Try

            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Local State") Then
                ' Chrome's Local State JSON names the last used profile folder, so the profile
                ' with the extension can be found without scanning every profile folder.
                Dim localState As Object = JsonConvert.DeserializeObject(Of JObject)(File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Local State"))
                If localState("profile")("last_used") IsNot Nothing Then
                    If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\" & localState("profile")("last_used").ToString & "\Secure Preferences") Then
                        If File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\" & localState("profile")("last_used").ToString & "\Secure Preferences").Contains("pganeibhckoanndahmnfggfoeofncnii") Then
                            installChrome.Enabled = False
                            installChrome.Text = "Chrome Extension Installed"
                        End If
                    End If
                Else
                    If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Default\Secure Preferences") Then
                        If File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Default\Secure Preferences").Contains("pganeibhckoanndahmnfggfoeofncnii") Then
                            installChrome.Enabled = False
                            installChrome.Text = "Chrome Extension Installed"
                        End If
                    End If
                End If
            Else
                installChrome.Enabled = False
                installChrome.Text = "Chrome Not Installed"
            End If

            If Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla\Firefox\Profiles") Then
                ' Every profile is scanned and any profile holding the extension sets the button.
                ' The running-process check does not depend on the profile, so several matching
                ' profiles all give the same result.
                For Each foundDir As String In Directory.EnumerateDirectories(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla\Firefox\Profiles")
                    If Directory.Exists(foundDir) AndAlso File.Exists(foundDir & "\extensions.json") AndAlso
                        File.ReadAllText(foundDir & "\extensions.json").Contains("zenridex@getzenridex.com") Then
                        ' A running Firefox needs a restart, so the button stays enabled for the
                        ' user to request one.
                        If Process.GetProcessesByName("firefox").Length > 0 Then
                            firefoxRestart = True
                            installFirefox.Enabled = True
                            installFirefox.Text = "Firefox Restart Required"
                        Else
                            installFirefox.Enabled = False
                            installFirefox.Text = "Firefox Extension Installed"
                        End If
                    End If
                Next
            Else
                installFirefox.Enabled = False
                installFirefox.Text = "Firefox Not Installed"
            End If

            ' Opera counts as absent only when all three checks fail: no App Paths entry in HKLM
            ' and no launcher in either Program Files folder. Only the default "Opera Stable"
            ' profile is checked for the extension.
            If (GetRegistryKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\opera.exe") Is Nothing) And Not File.Exists("C:\Program Files\Opera\launcher.exe") And Not File.Exists("C:\Program Files (x86)\Opera\launcher.exe") Then
                installOpera.Enabled = False
                installOpera.Text = "Opera Not Installed"
            Else
                If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera Software\Opera Stable\Preferences") Then
                    If File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera Software\Opera Stable\Preferences").Contains("efnolkfmdbinpkbnfigocgfglnhahldj") Then
                        installOpera.Enabled = False
                        installOpera.Text = "Opera Extension Installed"
                    End If
                End If
            End If

            ' Called directly because EnabledChanged fires only on a real change. Buttons that
            ' were already disabled, or the Edge button, would otherwise never trigger the check.
            OnDisable()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Disabling the button first keeps a second click from launching the installer twice. It also
    ''' fires EnabledChanged, so the close button can unlock.
    ''' </summary>
    Private Sub InstallChromeExt() Handles installChrome.Click
        installChrome.Enabled = False
        RefreshBrowser("chrome")
    End Sub

    Private Sub InstallFirefoxExt() Handles installFirefox.Click
        installFirefox.Enabled = False
        ' The restart path does not run the installer, because the extension is already present
        ' and only needs Firefox to reload.
        If firefoxRestart Then
            MsgBox("Firefox will close and be restarted after you click OK. Please save your work.")
            ' Every process named firefox is killed, so child processes are included. A kill fails
            ' when the child has already exited with its parent.
            For Each p As Process In Process.GetProcesses()
                If StrComp(p.ProcessName, "firefox") = 0 Then
                    Try
                        p.Kill()
                    Catch ex As Exception
                        ' A child that ended with the main process can't be killed any more.
                    End Try
                End If
            Next
            If File.Exists("C:\Program Files\Mozilla Firefox\firefox.exe") Then
                Process.Start("C:\Program Files\Mozilla Firefox\firefox.exe")
            ElseIf File.Exists("C:\Program Files (x86)\Mozilla Firefox\firefox.exe") Then
                Process.Start("C:\Program Files (x86)\Mozilla Firefox\firefox.exe")
            Else
                Dim prc As New Process()
                prc.StartInfo.FileName = "cmd.exe"
                prc.StartInfo.RedirectStandardInput = True
                prc.StartInfo.CreateNoWindow = True
                prc.StartInfo.UseShellExecute = False
                prc.Start()
                prc.StandardInput.WriteLine("start firefox.exe")
                prc.StandardInput.Flush()
                prc.StandardInput.Close()
                prc.WaitForExit(1000)
            End If
        Else
            RefreshBrowser("firefox")
        End If
    End Sub

    Private Sub InstallOperaExt() Handles installOpera.Click
        installOpera.Enabled = False
        RefreshBrowser("opera")
    End Sub

    Private Sub CloseWindow() Handles close.Click
        ActiveForm.Close()
    End Sub

    ''' <summary>
    ''' Starts CTHostInstaller.exe from the application folder with the arguments "&lt;browser&gt;
    ''' false", for example "chrome false". It does not wait for the installer to finish, and a
    ''' failure to start is ignored, so the button stays disabled.
    ''' </summary>
    Public Sub RefreshBrowser(ByVal browser As String)
        Try
            Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
            startInfo.FileName = AppDomain.CurrentDomain.BaseDirectory & "\CTHostInstaller.exe"
            startInfo.Arguments = browser & " false"
            Process.Start(startInfo)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens HKLM in the registry view that matches the OS bitness, so 64-bit entries are seen even
    ''' from a 32-bit process. An empty path returns the root key. A missing subkey comes back as
    ''' Nothing, which is the only result the caller tests.
    ''' </summary>
    Public Shared Function GetRegistryKey(ByVal keyPath As String) As RegistryKey
        Dim root As RegistryKey
        Dim sub_key As RegistryKey
        root = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32))
        If String.IsNullOrEmpty(keyPath) Then
            sub_key = root
        Else
            sub_key = root.OpenSubKey(keyPath)
        End If
        Return sub_key
    End Function

    ''' <summary>
    ''' Once all four buttons are disabled, the close button becomes enabled and explain2 is shown.
    ''' Nothing here turns them off again.
    ''' </summary>
    Private Sub OnDisable() Handles installChrome.EnabledChanged, installFirefox.EnabledChanged, installOpera.EnabledChanged
        If (Not installEdge.Enabled And Not installChrome.Enabled And Not installFirefox.Enabled And Not installOpera.Enabled) Then
            close.Enabled = True
            explain2.Visible = True
        End If
    End Sub

End Class
