' Bridges an embedded web page and the local machine. GetSettings gathers settings, lock state and
' file data from the registry and disk on a background task, then hands them to the page by
' navigating a hidden browser control to an init address with the values packed into its query.
' Other members answer page requests: a product-key check over a web request, statistics export
' and deletion, and saving and loading zoom. They also read browser policy values and pick a
' profile from browser profile JSON. All registry access goes through two helpers that open the
' machine or user hive in the view matching the operating system's bitness. The user helper
' creates missing keys, while the machine helper returns Nothing for them.
Imports System.Data.SQLite
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Security.Cryptography
Imports System.Text
Imports System.Runtime.InteropServices

Imports System.Net
Imports System.IO
Imports SHDocVw
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Microsoft.Win32
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports System.Security.AccessControl

Partial Public Class ZenriDex
    Inherits Form

    ' Checks for an internet connection
    Private Declare Auto Function InternetGetConnectedState Lib "wininet.dll" (ByRef Description As Integer, ByVal ReservedValue As Integer) As Boolean

    ' Installs Edge, taking the user to the Edge page on the Microsoft website
    Public Sub InstallEdge()
        Try
            ' Starting a web address through Process.Start opens it in the default handler. Any
            ' failure is passed to WriteError instead of reaching the caller.
            System.Diagnostics.Process.Start("https://www.microsoft.com/edge/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ' Installs Firefox, taking the user to the Firefox page on the Mozilla website
    Public Sub InstallFirefox()
        Try
            System.Diagnostics.Process.Start("https://www.mozilla.org/firefox/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once, because all work runs on a thread-pool task that is never awaited. The page
    ''' only gets its data later, through the navigation at the end. settingsInput is placed
    ''' unchanged into the usersettings field of the query.
    ''' </summary>
    Public Sub GetSettings(settingsInput As String)

        Dim t As Task
        t = Task.Factory.StartNew(
            Sub()
                Try

                    ' Becomes "true" only when the file at user_account_path exists. Any
                    ' exception, including one from constructing ZenriDex_SQL, leaves "false".
                    Dim user_account_group_exists As String = "false"
                    Try
                        Dim rs = New ZenriDex_SQL()
                        If IO.File.Exists(user_account_path) Then
                            user_account_group_exists = "true"
                        End If
                    Catch ex As Exception
                        ' do nothing
                    End Try

                    ' The stored path is wrapped in quote on both sides. A missing value adds
                    ' nothing between the two quotes.
                    Dim audio_file As String = quote + GetCURegistryKey(settings_loc, False).GetValue("BlockerAudio") + quote
                    If audio_file Is Nothing OrElse audio_file = "Nothing" OrElse audio_file = "null" OrElse audio_file = "" Then
                        audio_file = quote + "null" + quote
                    Else
                        ' Placeholders such as ${profile} are expanded before the path is checked
                        ' on disk.
                        audio_file = FillInVariables(audio_file)

                        If Not audio_file = quote + "null" + quote Then
                            ' Drops the first and last character to recover the bare path. With a
                            ' one-character quote, a wrapped value of 12 characters yields the 10
                            ' between them.
                            Dim root_string As String = audio_file.Substring(1, audio_file.Length - 2)
                            ' A path that no longer exists falls back to the quoted "null", so the
                            ' page never gets a dangling file.
                            If Not IO.File.Exists(root_string) Then
                                audio_file = quote + "null" + quote
                            End If
                        End If

                    End If

                    ' Check for integrity
                    Dim integrity_violated As Boolean = False

                    ' Any exception from the three reads, the base64 decode or VerifyIntegrity
                    ' sets integrity_violated. A missing value therefore counts the same as a
                    ' failed check.
                    Try
                        Dim settings_integrity As String = GetCURegistryKey(settings_integrity_loc, False).GetValue("Integrity")

                        Dim package_date As String = GetCURegistryKey(settings_integrity_loc, False).GetValue("Date")
                        Dim package_json As String = GetCURegistryKey(settings_integrity_loc, False).GetValue("Package")
                        package_json = Encoding.UTF8.GetString(Convert.FromBase64String(package_json))
                        ZenriDexUtility.VerifyIntegrity(package_date, package_json, settings_integrity)

                    Catch ex As Exception
                        integrity_violated = True
                    End Try

                    Dim new_rules_action As String = GetCURegistryKey(settings_loc, False).GetValue("NewRules")
                    Dim blocker_sound As String = GetCURegistryKey(settings_loc, False).GetValue("BlockerSound")

                    ' The ?. operator yields Nothing when the machine key is absent, instead of
                    ' throwing.
                    Dim timer_set As String = GetLMRegistryKey(locked_mode_path)?.GetValue("Started")
                    Dim timer_date_end As String = GetLMRegistryKey(locked_mode_path)?.GetValue("End")

                    Dim locked_mode_status As String = "null"
                    Dim timer_date_status As Boolean = False
                    Dim locked_mode_end As String = "null"
                    ' With an End value, the value is parsed as six dash-separated numbers (year,
                    ' month, day, hour, minute, second), and the status becomes that date's
                    ' default string. Without End, Started is parsed and the status is
                    ' "permanent". In both cases timer_date_status is True only when that date is
                    ' now or later.
                    If Not timer_set Is Nothing Then
                        Dim timer_date As DateTime
                        If Not timer_date_end Is Nothing Then
                            timer_date = DateTime.ParseExact(timer_date_end, "yyyy-M-d-H-m-s", Nothing)
                            locked_mode_end = timer_date_end
                            locked_mode_status = timer_date.ToString()
                        Else
                            timer_date = DateTime.Parse(timer_set)
                            locked_mode_status = "permanent"
                        End If
                        timer_date_status = timer_date >= Date.Now
                    End If

                    ' When no machine lock exists, the status and end come from the app state
                    ' file, and success forces timer_date_status to True. If only the end read
                    ' throws, the status is kept but the flag stays False.
                    If locked_mode_status = "null" Then
                        Try
                            locked_mode_status = GetValueSimple(ZenriDexUtility.ZenriDexDataStore + "\AppState.json", "LockedModeStatus")
                            locked_mode_end = GetValueSimple(ZenriDexUtility.ZenriDexDataStore + "\AppState.json", "LockedModeEnd")
                            timer_date_status = True
                        Catch ex As Exception
                            ' probably not set. don't care. don't bother.
                        End Try
                    End If

                    ' Decides what to do with a lock. With no Started value, the status is "not
                    ' timed". A permanent lock is left alone. A lock whose date has passed has its
                    ' Package and Started values set to "null". A running lock is verified. Any
                    ' exception on the way clears the user-hive values and resets the status to
                    ' "null".
                    Try
                        Dim settings_integrity As String = GetCURegistryKey(locked_mode_integrity_loc, False).GetValue("Integrity")
                        Dim package_date As String = GetCURegistryKey(locked_mode_integrity_loc, False).GetValue("Date")
                        Dim json_package As String = GetCURegistryKey(locked_mode_integrity_loc, False).GetValue("Package")
                        json_package = Encoding.UTF8.GetString(Convert.FromBase64String(json_package))

                        ' vbNullString is Nothing, so this is true only when the machine key gave
                        ' no Started value.
                        If timer_set Is vbNullString Then
                            locked_mode_status = "not timed"
                        ElseIf locked_mode_status = "permanent" Then
                        Else
                            If Not timer_date_status Then
                                GetCURegistryKey(locked_mode_integrity_loc, True).SetValue("Package", "null")

                                GetCURegistryKey(locked_mode_path, True).SetValue("Started", "null")

                                ' Machine-hive writes need write access to that key. A failure
                                ' there is ignored after the user-hive values are already cleared.
                                If Not GetLMRegistryKey(locked_mode_path) Is Nothing Then
                                    Try
                                        GetLMRegistryKey(locked_mode_integrity_loc, True).SetValue("Package", "null")

                                        GetLMRegistryKey(locked_mode_path, True).SetValue("Started", "null")
                                    Catch ex As Exception

                                        ' I'm sorry, there's not much more I can do.

                                    End Try

                                End If

                            Else
                                ZenriDexUtility.VerifyIntegrity(package_date, json_package, settings_integrity)
                            End If
                        End If

                    Catch ex As Exception
                        GetCURegistryKey(locked_mode_integrity_loc, True).SetValue("Package", "null")

                        GetCURegistryKey(locked_mode_path, True).SetValue("Started", "null")

                        locked_mode_status = "null"
                    End Try

                    ' Always "pass" here. It is sent to the page as export_action.
                    Dim export_action As String = "pass"


                    Dim existing_background As String

                    Try
                        ' The custom block image is sent inline as base64. A missing or unreadable
                        ' file sends an empty string.
                        existing_background = Convert.ToBase64String(File.ReadAllBytes(user_backgrounds + "\block.png"))
                    Catch ex As Exception
                        existing_background = ""
                    End Try

                    ' Overwrites the Accounts value with "null" on every call, creating the key if
                    ' it doesn't exist.
                    GetCURegistryKey("accounts", True).SetValue("Accounts", "null")

                    Dim whitelist_applications As String = GetCURegistryKey(settings_whitelist_applications, False).GetValue("whitelist_applications")

                    Dim whitelist_websites As String = GetCURegistryKey(settings_whitelist_websites, False).GetValue("whitelist_websites")

                    ' Waits one second on the background thread before navigating. The UI thread
                    ' stays free meanwhile.
                    Thread.Sleep(1000)

                    ' The control is looked up by name on the main window. Navigate runs through
                    ' Invoke so it executes on the UI thread. Each field is name=value, fields are
                    ' joined by "__", and values are inserted without encoding. SOURCE_ID falls
                    ' back to "404" when it isn't stored.
                    Dim VB6 As System.Windows.Forms.WebBrowser = MainWindow_EB.Controls.Item("VB6")
                    MainWindow_EB.Invoke(New MethodInvoker(Sub() VB6.Navigate("www.zenridexblocker/init?user_account_group_exists=user_account_group_exists__html5_storage__null__first_run=first_run__php_version=php_version__localcritical=localcritical__dataCritical=dataCritical__foldercritical=foldercritical__lockCritical=lockCritical__eventLogCritical=eventLogCritical__lockedmodestatus=" + locked_mode_status + "__lockedmodestart=lockedmodestart__lockedmodeend=" + locked_mode_end + "__AppLogo=applogo__blockerAudio=" + audio_file + "__newRulesAction=" + new_rules_action + "__export_action=" + export_action + "__existing_background=" + existing_background + "__whitelist_applications=" + whitelist_applications + "__whitelist_websites=" + whitelist_websites + "__usersettings=" + settingsInput + "__screenshot_index=" + screenshot_index + "__SOURCE_ID=" + GetCURegistryKey(settings_loc, False).GetValue("SOURCE_ID", "404") + "__is_secure=true" + "__extensions=extensions__numberextensions=0__update_info=update_info__blocks_stats=blocks_stats__updater=true" + "__quote=quote" + "__text_autostart_blocker_header=text_autostart_blocker_header__quickblock_control=quickblock_control__text_submit_restriction=text_submit_restriction__text_congrats=text_congrats" + "__cancel=")))

                Catch ex As Exception
                    ' Because the task is never awaited, this is the only place its failures
                    ' surface.
                    WriteError(ex)
                End Try
            End Sub)

    End Sub

    ' Resets (deletes) the user's statistics
    Public Sub DeleteStats()
        ' Starts the helper from the application folder with the delete flag and doesn't wait for
        ' it to finish. Nothing catches errors here, so a missing executable throws to the caller.
        System.Diagnostics.Process.Start(System.AppDomain.CurrentDomain.BaseDirectory + "\ServiceHub.Helper.exe", "-delete-stats")
    End Sub

    ' Exports the user's statistics to the user's chosen location
    Public Sub ExportStats(data)
        Dim myTI As TextInfo = New CultureInfo("en-US", False).TextInfo
        ' The dialog opens in the user profile folder. DefaultExt appends .csv when the user types
        ' a name with no extension.
        Dim sfd As New SaveFileDialog With {.Title = "Export statistics to file...",
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
            .Filter = "CSV file (*.csv)|*.csv",
            .FilterIndex = 1,
            .FileName = "ZenriDex Blocker Statistics",
            .DefaultExt = "csv"}

        ' Only OK writes anything. The data is written exactly as received and replaces an
        ' existing file, and a write failure is shown to the user rather than logged.
        If sfd.ShowDialog() = DialogResult.OK Then
            Try
                File.WriteAllText(sfd.FileName, data)
            Catch ex As Exception
                MsgBox("Error writing to the selected location. Please try saving somewhere else.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns one of three strings. A 24-character alphanumeric key is sent upper-cased to the
    ''' activation service and gives "pass" when the reply contains "true". A 6-character
    ''' alphanumeric key gives "update" with no network call. Everything else, including Nothing,
    ''' gives "fail".
    ''' </summary>
    Public Function CheckProductKey(productKey As String)
        If (Not productKey Is Nothing) Then
            ' Case is folded before the check. For example "abc123" becomes "ABC123", has length 6
            ' and returns "update".
            If (productKey.Length = 24 AndAlso IsAlphaNum(productKey.ToUpper)) Then
                Try
                    Dim answer As String = GetHTML("https://activation.example/activate/activate.php?v=4&key=" & productKey.ToUpper)
                    ' GetHTML returns "NULL" on any failure, which doesn't contain "true", so a
                    ' network error falls through to "fail".
                    If answer.Contains("true") Then
                        Return "pass"
                    End If
                Catch ex As Exception
                    ' do absolutely nothing
                End Try
            ElseIf (productKey.Length = 6 AndAlso IsAlphaNum(productKey.ToUpper)) Then
                Return "update"
            End If
        End If
        Return "fail"
    End Function
    Private Function IsAlphaNum(code As String) As Boolean
        Dim allowed As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        ' Each character is compared as a one-character string. The first one outside A–Z and 0–9
        ' returns False, so lower-case input must be upper-cased first.
        For Each c As String In code
            If Not allowed.Contains(c) Then
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Makes a blocking GET with a 6000 ms timeout. Any failure, including a timeout, returns the
    ''' literal "NULL" rather than throwing.
    ''' </summary>
    Private Function GetHTML(strPage As String) As String
        Dim response As String = "NULL"
        Try
            Dim myRequest As WebRequest = Net.WebRequest.Create(strPage)
            myRequest.Timeout = 6000

            Dim myResponse As WebResponse = myRequest.GetResponse()
            Dim sr As New StreamReader(myResponse.GetResponseStream())

            response = sr.ReadToEnd()
        Catch ex As Exception
            ' do nothing
        End Try

        Return response
    End Function


    ' Gets a registry key located under the LOCAL_MACHINE hive
    Private Shared Function GetLMRegistryKey(ByVal keyPath As String, Optional writeAccess As Boolean = False) As RegistryKey

        Dim newView As RegistryView

        ' The view follows the operating system's bitness, so a 32-bit process on 64-bit Windows
        ' reads the 64-bit hive instead of the redirected one.
        If Environment.Is64BitOperatingSystem Then
            newView = RegistryView.Registry64
        Else
            newView = RegistryView.Registry32
        End If

        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, newView)
            ' OpenSubKey returns Nothing for a missing path. The base key is disposed on return,
            ' while the opened subkey is handed back to the caller.
            Return baseKey.OpenSubKey(keyPath, writeAccess)
        End Using
    End Function

    ' Gets a registry key located under the CURRENT_USER hive
    Private Shared Function GetCURegistryKey(ByVal keyPath As String, writeAccess As Boolean) As RegistryKey

        Dim newView As RegistryView

        If Environment.Is64BitOperatingSystem Then
            newView = RegistryView.Registry64
        Else
            newView = RegistryView.Registry32
        End If

        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, newView)
            ' CreateSubKey creates the path when it is missing, even when writeAccess is False. A
            ' read of an absent value therefore gets Nothing from GetValue rather than a null-key
            ' error.
            Return baseKey.CreateSubKey(keyPath, writeAccess)
        End Using
    End Function


    ' Disables the web browser's built-in shortcuts
    Public Sub DisableShortcutsAfterShortDelay()
        ' Runs from the delayed continuation, 50 ms after the key press that re-enabled shortcuts.
        web.WebBrowserShortcutsEnabled = False
    End Sub

    ' http://www.dailyfreecode.com/code/catch-macro-keystroke-web-browser--1368.aspx
    Private Sub WebPreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles web.PreviewKeyDown


        ' KeyData includes modifiers, so each case matches one exact combination; Ctrl+Shift+C,
        ' for example, matches nothing. Editing and clipboard keys turn the browser's shortcuts on
        ' just long enough for this press, then turn them off again after 50 ms. Zoom keys go to
        ' the zoom helpers instead.
        Select Case e.KeyData


            Case Keys.Delete
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.A
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.C
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.F
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.V
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.X
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.Y
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.Z
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterShortDelay()
                                            End Sub)

            Case Keys.Control Or Keys.Add
                ZoomIn()

            Case Keys.Control Or Keys.Oemplus
                ZoomIn()

            Case Keys.Control Or Keys.Subtract
                ZoomOut()

            Case Keys.Control Or Keys.OemMinus
                ZoomOut()

            Case Keys.Control Or Keys.NumPad0
                ResetZoom()

            Case Keys.Control Or Keys.Multiply
                ResetZoom()

            Case Keys.Control Or Keys.D0
                ResetZoom()

            ' Alt+F4 also enables shortcuts, but hands off to DisableShortcutsAfterLongDelay
            ' instead of the short one.
            Case Keys.Alt Or Keys.F4
                web.WebBrowserShortcutsEnabled = True

                Task.Delay(50).ContinueWith(Sub()
                                                DisableShortcutsAfterLongDelay()
                                            End Sub)

        End Select

    End Sub


    ' Saves the user's browsing zoom inside of the registry
    Public Sub SaveZoom()

        Try
            ' Stores zoom as text under the settings key, which is created if absent. Write errors
            ' are ignored.
            GetCURegistryKey("Software\ZenriDex\Blocker\Settings", True).SetValue("Zoom", zoom.ToString)
        Catch ex As Exception

        End Try


    End Sub

    ' Grabs the zoom setting from the registery and applies it while browsing
    Public Sub GetZoom()
        Try


            ' A missing value makes Integer.Parse receive Nothing and throw, as does non-numeric
            ' text. Both cases reset the zoom.
            zoom = Integer.Parse(GetCURegistryKey("Software\ZenriDex\Blocker\Settings", False).GetValue("Zoom"))
        Catch ex As Exception
            ResetZoom()
        End Try

    End Sub

    ' http://stackoverflow.com/questions/520347/can-i-check-for-internet-connectivity-using-net
    Private Function CheckConnection() As Boolean

        Dim desc As Integer
        ' The flags written into desc are discarded. Only the Boolean result is used.
        Return InternetGetConnectedState(desc, 0)

    End Function

    ''' <summary>
    ''' Checks the user policy first, then the machine policy, and returns the first UserDataDir
    ''' found, converted to a string. It returns Nothing when neither is set or both reads fail.
    ''' </summary>
    Private Function ChromeCustomUserDataDir() As String

        ' try the CURRENT_USER first because that takes priority
        Try
            If (Not GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False) Is Nothing) Then

                Dim policyPath As Object = GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("UserDataDir")
                If Not policyPath Is Nothing Then
                    Return policyPath
                End If
            End If
        Catch ex As Exception
            ' ok, don't care
        End Try

        ' try the LOCAL_MACHINE
        Try
            If (Not GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome") Is Nothing) Then

                Dim policyPath As Object = GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("UserDataDir")
                If Not policyPath Is Nothing Then
                    Return policyPath
                End If
            End If
        Catch ex As Exception
            ' ok, whatever, don't care
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same user-then-machine lookup as ChromeCustomUserDataDir, against this browser's own policy
    ''' key.
    ''' </summary>
    Private Function BraveCustomUserDataDir() As String

        ' try the CURRENT_USER first because that takes priority
        Try
            If (Not GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False) Is Nothing) Then
                Dim policyPath As Object = GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("UserDataDir")
                If Not policyPath Is Nothing Then
                    Return policyPath
                End If
            End If
        Catch ex As Exception
            ' ok, don't care
        End Try

        ' try the LOCAL_MACHINE
        Try
            If (Not GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave") Is Nothing) Then
                Dim policyPath As Object = GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("UserDataDir")
                If Not policyPath Is Nothing Then
                    Return policyPath
                End If
            End If
        Catch ex As Exception
            ' ok, whatever, don't care
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same user-then-machine lookup, against this browser's policy key.
    ''' </summary>
    Private Function EdgeCustomUserDataDir() As String

        ' try the CURRENT_USER first because that takes priority
        Try
            If (Not GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False) Is Nothing) Then
                Dim policyPath As Object = GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("UserDataDir")
                If Not policyPath Is Nothing Then
                    Return policyPath
                End If
            End If
        Catch ex As Exception
            ' ok, don't care
        End Try

        ' try the LOCAL_MACHINE
        Try
            If (Not GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") Is Nothing) Then
                Dim policyPath As Object = GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("UserDataDir")
                If Not policyPath Is Nothing Then
                    Return policyPath
                End If
            End If
        Catch ex As Exception
            ' ok, don't care
        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Replacements run in sequence and are case-sensitive. Unknown placeholders stay as written.
    ''' For example, "${profile}\Music\a.mp3" becomes the user profile path followed by
    ''' "\Music\a.mp3".
    ''' </summary>
    Private Function FillInVariables(ByVal strIn As String) As String
        Return strIn.Replace("${user_name}", System.Environment.UserName).Replace("${machine_name}", System.Environment.MachineName).Replace("${profile}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile)).Replace("${documents}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)).Replace("${local_app_data}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)).Replace("${roaming_app_data}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)).Replace("${global_app_data}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)).Replace("${program_files}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)).Replace("${windows}", System.Environment.GetFolderPath(System.Environment.SpecialFolder.Windows))
    End Function

    ''' <summary>
    ''' Returns a profile directory key, or "|error|" when the file can't be read or parsed, has no
    ''' profile section, or the selection throws. Candidates come from info_cache and are keyed by
    ''' directory name, skipping the excluded display names. last_used wins if it is a candidate,
    ''' then the first candidate in last_active_profiles, then the highest active_time.
    ''' </summary>
    Private Function GetChromeProfile(ByVal localStatePath As String) As String
        Dim json As JObject = Nothing

        Try
            json = JsonConvert.DeserializeObject(Of JObject)(System.IO.File.ReadAllText(localStatePath))
        Catch ex As Exception
            ' return an error so default works
            Return "|error|"
        End Try


        If Not json Is Nothing Then
            If Not json("profile") Is Nothing Then
                Dim profiles As New Dictionary(Of String, Double)

                ' profiles to exclude
                Dim exclude() As String = {"__ARC_SYSTEM_PROFILE", "__DIA_SYSTEM_PROFILE"}

                Try
                    ' build our profiles list out from info_cache because that is comprehensive
                    If Not json("profile")("info_cache") Is Nothing Then
                        For Each kvp As JProperty In json("profile")("info_cache")
                            If Not kvp.Value("name") Is Nothing AndAlso Not exclude.Contains(kvp.Value("name").ToString) Then
                                ' An entry with no active_time counts as 0, so it is chosen only
                                ' if no other candidate has a higher time.
                                Dim active_time As Double = 0

                                If Not kvp.Value("active_time") Is Nothing Then
                                    active_time = kvp.Value("active_time").Value(Of Double)()
                                End If

                                profiles.Add(kvp.Name, active_time)
                            End If

                        Next
                    End If

                    ' take highest priority to "last_used"
                    If Not json("profile")("last_used") Is Nothing Then
                        Dim lastUsed As String = json("profile")("last_used").ToString
                        If profiles.ContainsKey(lastUsed) Then
                            Return lastUsed
                        End If
                    End If

                    ' take second priority to "last_active_profiles"
                    If Not json("profile")("last_active_profiles") Is Nothing Then
                        For Each token As JToken In json("profile")("last_active_profiles")
                            Dim lastActiveProfile As String = token.ToString
                            If profiles.ContainsKey(lastActiveProfile) Then
                                Return lastActiveProfile
                            End If
                        Next
                    End If

                    ' just take a guess based on "active_time"
                    ' https://stackoverflow.com/questions/40530566/find-key-with-maximum-value-in-dictionary
                    Return profiles.Aggregate(Function(l, r) If(l.Value > r.Value, l, r)).Key
                Catch ex As Exception

                End Try

            End If
        End If

        Return "|error|"
    End Function

    ''' <summary>
    ''' An empty user SID asks for the current user's packages, and id is matched as a package
    ''' family name. Any exception, such as the API being unavailable, gives False.
    ''' </summary>
    Private Function StoreAppInstalled(id As String) As Boolean
        'First check if win 10 OS... actually don't bother.
        Try
            Dim installedPackages = New Windows.Management.Deployment.PackageManager().FindPackagesForUser("", id)
            Return installedPackages IsNot Nothing AndAlso installedPackages.Any()
        Catch
            Return False
        End Try
    End Function

End Class
