' Provides the methods the hosted page calls, plus helpers for settings, zoom, keyboard shortcuts
' and browser detection. GetSettings parses settings JSON on a pool thread, then
' WriteSettingsToDatabase and PipeSettingsReloadMessage run in that order. Zoom is kept in the
' shared zoom field: it is saved to and read from the current-user registry, and ApplyZoom pushes
' it into the page body. Browser detection reads policy registry values for custom data folders
' and expands their placeholders. It then picks a profile for each Chromium browser and fills
' startBrowserSuffix, which is used for later launches.
Imports System.IO
Imports System.Net
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class ZenriDex
    Inherits Form

    ' ========================================
    ' Form fields and controls
    ' ========================================

    '========================================
    'Browsers
    '========================================

    Public Sub InstallEdge()
        ' A failure to launch is logged through WriteError instead of being raised to the caller.
        Try
            Process.Start("https://www.microsoft.com/edge/")
        Catch e As Exception
            WriteError(e)
        End Try
    End Sub
    Public Sub InstallFirefox()
        Try
            Process.Start("https://www.mozilla.org/firefox/")
        Catch e As Exception
            WriteError(e)
        End Try
    End Sub

    '========================================
    'Settings
    '========================================

    Public Sub GetSettings(ByVal settingsInput As String)
        ' Returns at once so the calling page isn't blocked while parsing, saving and reloading
        ' run on a pool thread; errors there are logged by GetSettingsInput.
        Task.Factory.StartNew(Sub()
                                  GetSettingsInput(settingsInput)
                              End Sub)
    End Sub

    Private Sub GetSettingsInput(ByVal settingsInput As String)
        Try
            ' If parsing throws, settings keeps its old value and nothing is saved or announced.
            ' Saving comes before the reload message, so anything reacting to that message reads
            ' the new values.
            settings = JsonConvert.DeserializeObject(Of Settings)(settingsInput)
            WriteSettingsToDatabase()
            PipeSettingsReloadMessage()
        Catch e As Exception
            WriteError(e)
        End Try
    End Sub

    Public Sub DeleteStats()
        Process.Start(AppDomain.CurrentDomain.BaseDirectory & "\ServiceHub.Helper.exe", "-delete-stats")
    End Sub

    ''' <summary>
    ''' Returns "pass" when a 24-character alphanumeric key is confirmed by the activation server.
    ''' Returns "update" for any 6-character alphanumeric key, with no network call. Anything else
    ''' gives "fail", including an unreachable server or a reply without "true". Keys are
    ''' upper-cased before the check, so "abc123" gives "update".
    ''' </summary>
    Public Function CheckProductKey(productKey As String)
        If productKey IsNot Nothing AndAlso productKey.Length = 24 AndAlso IsAlphaNum(productKey.ToUpper) Then
            Try
                If GetHTML("https://getzenridex.com/activate/activate.php?v=4&key=" & productKey.ToUpper).Contains("true") Then
                    Return "pass"
                End If
            Catch e As Exception

            End Try
        ElseIf productKey IsNot Nothing AndAlso productKey.Length = 6 AndAlso IsAlphaNum(productKey.ToUpper) Then
            Return "update"
        End If
        Return "fail"
    End Function

    ''' <summary>
    ''' Each character is tested against upper-case letters and digits only, so callers upper-case
    ''' first; an empty string passes because the loop never runs.
    ''' </summary>
    Private Function IsAlphaNum(ByVal code As String) As Boolean
        Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        For Each c As String In code
            If Not chars.Contains(c) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the response body, or the literal text "NULL" when the request fails or passes the
    ''' 6000 ms timeout, so callers test the content rather than catch errors.
    ''' </summary>
    Private Function GetHTML(ByVal strPage As String) As String
        Dim html = "NULL"
        Try
            Dim req As WebRequest = WebRequest.Create(strPage)
            req.Timeout = 6000
            Dim resp As WebResponse = req.GetResponse()
            Dim sr As StreamReader = New StreamReader(resp.GetResponseStream())
            html = sr.ReadToEnd()
        Catch ex As Exception
        End Try
        Return html
    End Function

    ''' <summary>
    ''' Picks the registry view that matches the OS bitness, so a 32-bit process still reads the
    ''' 64-bit machine hive; the subkey is read-only and is Nothing when absent.
    ''' </summary>
    Private Shared Function GetLMRegistryKey(ByVal keyPath As String) As RegistryKey
        Dim newView As RegistryView
        If Environment.Is64BitOperatingSystem Then
            newView = RegistryView.Registry64
        Else
            newView = RegistryView.Registry32
        End If
        Dim key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, newView)
        Return key.OpenSubKey(keyPath, False)
    End Function

    ''' <summary>
    ''' Uses CreateSubKey rather than OpenSubKey, so a missing current-user key is created even for
    ''' reads; writeAccess decides whether the returned key is writable.
    ''' </summary>
    Private Shared Function GetCURegistryKey(ByVal keyPath As String, ByVal writeAccess As Boolean) As RegistryKey
        Dim newView As RegistryView
        If Environment.Is64BitOperatingSystem Then
            newView = RegistryView.Registry64
        Else
            newView = RegistryView.Registry32
        End If
        Dim key = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, newView)
        Return key.CreateSubKey(keyPath, writeAccess)
    End Function

    '========================================
    'Web Interaction
    '========================================

    Public Sub DisableShortcutsAfterShortDelay()
        ' Turns off the browser control's own shortcuts; WebPreviewKeyDown switches them on only
        ' briefly for the keys it allows.
        web.WebBrowserShortcutsEnabled = False
    End Sub

    ''' <summary>
    ''' Sleeps for a second before marshalling back with Invoke, so it is only run from a
    ''' pool-thread continuation, never on the UI thread.
    ''' </summary>
    Private Sub DisableShortcutsAfterLongDelay()
        Threading.Thread.Sleep(1000)
        ' This runs on a pool thread; the control is changed on its own thread.
        Invoke(Sub() web.WebBrowserShortcutsEnabled = False)
    End Sub

    ''' <summary>
    ''' Browser shortcuts stay off except for an allowed set: select all, copy, find, paste, cut,
    ''' redo, undo and Delete turn them on for about 50 ms, which is long enough for the control to
    ''' handle the key. Zoom keys never enable shortcuts and change the zoom field directly instead.
    ''' </summary>
    Private Sub WebPreviewKeyDown(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs) Handles web.PreviewKeyDown
        Select Case e.KeyData
            Case Keys.A Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                ' FromCurrentSynchronizationContext captures the UI context here, so the reset
                ' after the delay runs on the UI thread that owns the control.
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            Case Keys.C Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            Case Keys.F Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            Case Keys.V Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            Case Keys.X Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            Case Keys.Y Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            Case Keys.Z Or Keys.Control
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            ' The keypad and main-keyboard plus and minus keys map to the same 10-point zoom step.
            Case Keys.Add Or Keys.Control, Keys.Oemplus Or Keys.Control
                ZoomIn()
            Case Keys.Subtract Or Keys.Control, Keys.OemMinus Or Keys.Control
                ZoomOut()
            Case Keys.D0 Or Keys.Control, Keys.NumPad0 Or Keys.Control, Keys.Multiply Or Keys.Control
                ResetZoom()
            Case Keys.Delete
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() web.WebBrowserShortcutsEnabled = False, TaskScheduler.FromCurrentSynchronizationContext())
            ' Alt+F4 keeps shortcuts on for about 1050 ms. This continuation has no UI scheduler,
            ' so the reset sleeps on a pool thread and then switches back through Invoke.
            Case Keys.F4 Or Keys.Alt
                web.WebBrowserShortcutsEnabled = True
                Task.Delay(50).ContinueWith(Sub() DisableShortcutsAfterLongDelay())
        End Select
    End Sub

    ''' <summary>
    ''' The value is written as text under the current-user settings key, and any failure is
    ''' ignored.
    ''' </summary>
    Public Sub SaveZoom()
        Try
            Using zoomKey As RegistryKey = GetCURegistryKey("Software\ZenriDex\Blocker\Settings", True)
                zoomKey.SetValue("Zoom", zoom.ToString)
            End Using
        Catch e As Exception
        End Try
    End Sub

    Public Sub GetZoom()
        Try
            Using zoomKey As RegistryKey = GetCURegistryKey("Software\ZenriDex\Blocker\Settings", False)
                ' A missing value or unparsable text makes Parse throw, and the catch then applies
                ' the DPI-based default through ResetZoom.
                zoom = Integer.Parse(CStr(zoomKey.GetValue("Zoom")))
            End Using
        Catch e As Exception
            ResetZoom()
        End Try
    End Sub

    Private Sub ZoomIn()
        ' Steps by 10 and clamps at 1000, so 995 becomes 1000; ZoomOut clamps at 10, which keeps
        ' the page between 10% and 1000%.
        zoom = Math.Min(zoom + 10, 1000)
        ApplyZoom()
    End Sub

    Private Sub ZoomOut()
        zoom = Math.Max(zoom - 10, 10)
        ApplyZoom()
    End Sub

    Private Sub ResetZoom()
        ' SetZoomDependingOnDPI chooses the default value for the screen, and ApplyZoom then
        ' pushes it into the page.
        SetZoomDependingOnDPI()
        ApplyZoom()
    End Sub

    Private Sub ApplyZoom()
        Try
            ' The zoom value becomes CSS on the body, so 120 gives "zoom: 120%". If no document is
            ' loaded, the exception is swallowed and only the field holds the value.
            web.Document.Body.Style = "zoom: " & zoom & "%"
        Catch e As Exception
        End Try
    End Sub

    '========================================
    'Network Manipulation
    '========================================

    Private Function CheckConnection() As Boolean
        ' InternetGetConnectedState writes flags into Desc, which are not read; only its Boolean
        ' result is returned.
        Dim Desc As Integer
        Return InternetGetConnectedState(Desc, 0)
    End Function

    '========================================
    'Browser User Data Directory
    '========================================

    Private Function ChromeCustomUserDataDir() As String

        ' The current-user policy is checked before the machine policy, so a user-level
        ' UserDataDir wins. A registry error moves on to the next source, and Nothing means no
        ' custom folder.
        Try
            ' GetCURegistryKey creates the key if it is missing, or throws if creation isn't
            ' allowed, so the UserDataDir value check is what actually decides.
            If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False) IsNot Nothing Then
                Dim policyPath = GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("UserDataDir")
                If policyPath IsNot Nothing Then
                    Return CStr(policyPath)
                End If
            End If
        Catch e As Exception
            'Do nothing
        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome") IsNot Nothing Then
                Dim policyPath = GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("UserDataDir")
                If policyPath IsNot Nothing Then
                    Return CStr(policyPath)
                End If
            End If
        Catch e As Exception
            'Do nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same user-then-machine lookup as ChromeCustomUserDataDir, against this browser's
    ''' policy key.
    ''' </summary>
    Private Function BraveCustomUserDataDir() As String

        Try
            If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False) IsNot Nothing Then
                Dim policyPath = GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("UserDataDir")
                If policyPath IsNot Nothing Then
                    Return CStr(policyPath)
                End If
            End If
        Catch e As Exception
            'Do nothing
        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave") IsNot Nothing Then
                Dim policyPath = GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("UserDataDir")
                If policyPath IsNot Nothing Then
                    Return CStr(policyPath)
                End If
            End If
        Catch e As Exception
            'Do nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same user-then-machine lookup as ChromeCustomUserDataDir, against this browser's
    ''' policy key.
    ''' </summary>
    Private Function EdgeCustomUserDataDir() As String

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False) IsNot Nothing Then
                Dim policyPath = GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("UserDataDir")
                If policyPath IsNot Nothing Then
                    Return CStr(policyPath)
                End If
            End If
        Catch e As Exception
            'Do nothing
        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing Then
                Dim policyPath = GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("UserDataDir")
                If policyPath IsNot Nothing Then
                    Return CStr(policyPath)
                End If
            End If
        Catch e As Exception
            'Do nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Expands placeholders a policy path may contain, so "${local_app_data}\X" becomes the local
    ''' app data folder followed by "\X". Matching is case-sensitive, and unknown placeholders stay
    ''' as written.
    ''' </summary>
    Private Function FillInVariables(strIn As String) As String
        Return strIn.Replace("${user_name}", Environment.UserName).
            Replace("${machine_name}", Environment.MachineName).
            Replace("${profile}", Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)).
            Replace("${documents}", Environment.GetFolderPath(Environment.SpecialFolder.Personal)).
            Replace("${local_app_data}", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)).
            Replace("${roaming_app_data}", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)).
            Replace("${global_app_data}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).
            Replace("${program_files}", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)).
            Replace("${windows}", Environment.GetFolderPath(Environment.SpecialFolder.Windows))
    End Function

    ''' <summary>
    ''' Returns the profile folder to use: the recorded last_used profile if it is known, otherwise
    ''' the profile whose History file was written most recently. Profiles come from info_cache,
    ''' minus two reserved system names, plus Guest Profile when its folder exists. Any error gives
    ''' Nothing.
    ''' </summary>
    Private Function GetChromeProfile(ByVal localStatePath As String) As String
        Dim localState As JObject = Nothing
        Dim validUserDataPath As String = Nothing
        Try
            localState = JsonConvert.DeserializeObject(Of JObject)(ReadAllTextWithRetry(localStatePath, 3, 500))
            ' The user data folder is everything before the last backslash, so "...\User
            ' Data\Local State" gives "...\User Data".
            validUserDataPath = localStatePath.Substring(0, localStatePath.LastIndexOf("\"))
            If localState IsNot Nothing AndAlso localState("profile") IsNot Nothing Then
                Dim validProfiles As New Dictionary(Of String, DateTime)
                Dim blacklistedProfileNames = {"__ARC_SYSTEM_PROFILE", "__DIA_SYSTEM_PROFILE"}
                If localState("profile")("info_cache") IsNot Nothing Then
                    For Each profile As JProperty In localState("profile")("info_cache")
                        If profile.Value("name") IsNot Nothing Then
                            If Not blacklistedProfileNames.Contains(profile.Value("name").ToString()) Then
                                If File.Exists(validUserDataPath & "\" & profile.Name & "\History") Then
                                    validProfiles.Add(profile.Name, File.GetLastWriteTime(validUserDataPath & "\" & profile.Name & "\History"))
                                Else
                                    ' A profile without a History file sorts as oldest and is only
                                    ' chosen when no profile has one.
                                    validProfiles.Add(profile.Name, DateTime.MinValue)
                                End If
                            End If
                        Else
                            If File.Exists(validUserDataPath & "\" & profile.Name & "\History") Then
                                validProfiles.Add(profile.Name, File.GetLastWriteTime(validUserDataPath & "\" & profile.Name & "\History"))
                            Else
                                validProfiles.Add(profile.Name, DateTime.MinValue)
                            End If
                        End If
                    Next
                End If

                If Directory.Exists(validUserDataPath & "\Guest Profile") Then
                    If File.Exists(validUserDataPath & "\Guest Profile\History") Then
                        validProfiles.Add("Guest Profile", File.GetLastWriteTime(validUserDataPath & "\Guest Profile\History"))
                    Else
                        validProfiles.Add("Guest Profile", DateTime.MinValue)
                    End If
                End If

                ' last_used must be a string naming a profile collected above. A name missing from
                ' info_cache, or an empty string, is ignored and the History times decide.
                If localState("profile")("last_used") IsNot Nothing AndAlso localState("profile")("last_used").Type = JTokenType.String Then
                    Dim lastUsed = localState("profile")("last_used").ToString
                    If lastUsed <> "" AndAlso validProfiles.ContainsKey(lastUsed) Then
                        Return lastUsed
                    End If
                End If

                ' Keeps the later entry of each pair, and on a tie the right-hand one. With no
                ' profiles at all, Aggregate throws and the catch returns Nothing.
                Return validProfiles.Aggregate(Function(l, r) If(DateTime.Compare(l.Value, r.Value) > 0, l, r)).Key
            End If
        Catch e As Exception
            'Do nothing
        End Try
        Return Nothing
    End Function

    Private Function StoreAppInstalled(ByVal id As String) As Boolean
        Try
            Dim manager = New Windows.Management.Deployment.PackageManager()
            ' An empty user id makes FindPackagesForUser search the current user's packages for
            ' the given family name; any failure reports False.
            Dim installedPackages = manager.FindPackagesForUser("", id)
            Return installedPackages IsNot Nothing AndAlso installedPackages.Any()
        Catch e As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The browsers that are installed without the extension, comma separated. For each Chromium
    ''' browser the last used profile is remembered in startBrowserSuffix, so StartBrowser opens the
    ''' install page in that profile.
    ''' </summary>
    Private Function GetBrowserInstallList() As String
        Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim list As New List(Of String)
        ' These fields are overwritten on every call with the current policy values, or Nothing
        ' when there is no policy.
        customUserDataChrome = ChromeCustomUserDataDir()
        customUserDataBrave = BraveCustomUserDataDir()
        customUserDataEdge = EdgeCustomUserDataDir()
        ' Each browser key maps to its policy folder with placeholders expanded, or else to the
        ' default folder under local app data.
        Dim chromium As New Dictionary(Of String, String) From {
            {"chrome", If(customUserDataChrome Is Nothing, localAppData & "\Google\Chrome\User Data", FillInVariables(customUserDataChrome))},
            {"brave", If(customUserDataBrave Is Nothing, localAppData & "\BraveSoftware\Brave-Browser\User Data", FillInVariables(customUserDataBrave))},
            {"msedge", If(customUserDataEdge Is Nothing, localAppData & "\Microsoft\Edge\User Data", FillInVariables(customUserDataEdge))}
        }
        For Each browser In chromium
            ' A browser without a Local State file is treated as not installed and is left off the
            ' list.
            If File.Exists(browser.Value & "\Local State") Then
                Dim profile = GetChromeProfile(browser.Value & "\Local State")
                If profile Is Nothing Then profile = "Default"
                ' Falls back to "Default" when no profile can be chosen; the name is quoted, as in
                ' --profile-directory="Profile 1".
                startBrowserSuffix(browser.Key) = " --profile-directory=""" & profile & """"
                Dim preferences = browser.Value & "\" & profile & "\Secure Preferences"
                ' The extension counts as present when its id appears anywhere in that profile's
                ' Secure Preferences text; a missing file puts the browser on the list.
                If Not File.Exists(preferences) OrElse Not ReadAllTextWithRetry(preferences, 3, 500).Contains("pganeibhckoanndahmnfggfoeofncnii") Then list.Add(browser.Key)
            End If
        Next
        If Directory.Exists(appData & "\Mozilla\Firefox\Profiles") Then
            ' Listed when the profiles folder exists and no profile's extensions.json contains the
            ' add-on id; a profiles folder with no subfolders is listed too.
            If Not Directory.EnumerateDirectories(appData & "\Mozilla\Firefox\Profiles").Any(Function(d) File.Exists(d & "\extensions.json") AndAlso ReadAllTextWithRetry(d & "\extensions.json", 3, 500).Contains("zenridex@getzenridex.com")) Then list.Add("firefox")
        End If
        ' Checked through one Preferences file rather than per profile, and listed only when that
        ' file exists without the extension id.
        If File.Exists(appData & "\Opera Software\Opera Stable\Preferences") AndAlso Not ReadAllTextWithRetry(appData & "\Opera Software\Opera Stable\Preferences", 3, 500).Contains("efnolkfmdbinpkbnfigocgfglnhahldj") Then list.Add("opera")
        ' Returns comma-joined keys such as "chrome,firefox", or an empty string when no browser
        ' needs the extension.
        Return String.Join(",", list)
    End Function

End Class
