' Collects facts about the machine and the user into the form's shared state, and returns some of
' that state as text. The browser checks read Chrome, Brave and Edge policy values from the
' machine-wide hive first and then the per-user hive. Each check sets an ignore flag as soon as it
' finds private browsing turned off. Other routines fill settings.Additional with the update
' status, app file names from the database, local profile names and the window title. The public
' functions serialize settings or allowances to JSON, with two of them refreshing their data
' first.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports Microsoft.Data.Sqlite
Imports System.DirectoryServices.AccountManagement

Partial Public Class ZenriDex
    Inherits Form

    ''' <summary>
    ''' Runs four checks in a fixed order: machine IncognitoEnabled = 0, user IncognitoEnabled = 0,
    ''' machine IncognitoModeAvailability = 1, user IncognitoModeAvailability = 1. The first one
    ''' that matches sets the flag and returns. Each check has its own Try, so an unreadable or
    ''' non-numeric value only skips that check and the next one still runs.
    ''' </summary>
    Private Sub SetChromeIncognito()
        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoEnabled") IsNot Nothing Then
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoEnabled")) = 0 Then
                        ignoreChromeIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoEnabled") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoEnabled")) = 0 Then
                        ignoreChromeIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoModeAvailability") IsNot Nothing Then
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoModeAvailability")) = 1 Then
                        ignoreChromeIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoModeAvailability") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoModeAvailability")) = 1 Then
                        ignoreChromeIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' Reached only when no check matched, so a flag left True by an earlier run is cleared
        ' here.
        ignoreChromeIncognito = False
    End Sub

    ''' <summary>
    ''' Same four ordered policy checks as SetChromeIncognito, applied to the Brave policy key and
    ''' its own flag.
    ''' </summary>
    Private Sub SetBraveIncognito()
        Try
            If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoEnabled") IsNot Nothing Then
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoEnabled")) = 0 Then
                        ignoreBraveIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoEnabled") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoEnabled")) = 0 Then
                        ignoreBraveIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoModeAvailability") IsNot Nothing Then
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoModeAvailability")) = 1 Then
                        ignoreBraveIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoModeAvailability") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoModeAvailability")) = 1 Then
                        ignoreBraveIncognito = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        ' Clears a flag left over from an earlier call when no policy matched.
        ignoreBraveIncognito = False
    End Sub

    ''' <summary>
    ''' Checks InPrivateModeAvailability = 1 and then InPrivateEnabled = 0, each first for the
    ''' machine and then for the user. As a last resort it reads the parental-controls settings
    ''' file. The first positive result sets the flag and returns.
    ''' </summary>
    Private Sub SetEdgePrivateWindows()
        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability") IsNot Nothing Then
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability")) = 1 Then
                        ignoreEdgePrivateWindows = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateModeAvailability") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateModeAvailability")) = 1 Then
                        ignoreEdgePrivateWindows = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled") IsNot Nothing Then
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled")) = 0 Then
                        ignoreEdgePrivateWindows = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateEnabled") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateEnabled")) = 0 Then
                        ignoreEdgePrivateWindows = True
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            ' The settings file is only consulted when it exists; otherwise control falls straight
            ' to clearing the flag.
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Microsoft\Windows\Parental Controls\settings\settings.bin") Then
                Dim content
                Try
                    ' Null characters are stripped so the remaining text can be parsed as JSON.
                    content = ReadAllTextWithRetry(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Microsoft\Windows\Parental Controls\settings\settings.bin", 3, 500).Replace(vbNullChar, "")
                Catch ex As Exception
                    ' With an empty object the ChildAccounts lookup below finds nothing and
                    ' throws. The outer Catch then swallows that error, so a failed read ends with
                    ' the flag False.
                    content = "{}"
                End Try
                ' Entries under ChildAccounts are keyed by the current user's SID string.
                Dim sid As String = UserPrincipal.Current.Sid.ToString()
                Dim parsedPcSettings As JObject = JsonConvert.DeserializeObject(Of JObject)(CStr(content))
                ' All three flags must be true for this user; one false or missing flag, or a
                ' missing SID entry, leaves the flag unset.
                If CBool(parsedPcSettings("ChildAccounts")(sid)("IsManagedUser")) AndAlso CBool(parsedPcSettings("ChildAccounts")(sid)("Enabled")) AndAlso CBool(parsedPcSettings("ChildAccounts")(sid)("ActivityReportingEnabled")) Then
                    ignoreEdgePrivateWindows = True
                    Exit Sub
                End If
            End If
        Catch ex As Exception

        End Try

        ignoreEdgePrivateWindows = False
    End Sub

    Private Sub SetAdditionalUpdate()
        ' Set to "false" up front so that no connection, a failed download or an unparsable reply
        ' all leave "false". The value is stored as the text "true" or "false", not as a Boolean.
        settings.Additional.UpdateAvailable = "false"

        Try
            ' All whitespace is removed before parsing with the invariant culture, so a reply of "
            ' 3.2\n" becomes "3.2". It counts as an update only if 3.2 is strictly greater than
            ' currentVersion.
            If CheckConnection() AndAlso Double.Parse(Regex.Replace(GetHTML("https://updates.example/version/windows/"), "\s+", String.Empty), CultureInfo.InvariantCulture) > currentVersion Then
                settings.Additional.UpdateAvailable = "true"
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the list of file names from the apps table. A database error stops reading, but the
    ''' rows already collected are still stored.
    ''' </summary>
    Private Sub SetAdditionalWin10()
        Dim win10 As New List(Of String)

        Try
            Dim cmd As SqliteCommand = New SqliteCommand("Select * FROM apps", dbService)
            Dim data As SqliteDataReader = cmd.ExecuteReader()

            While data.Read()
                ' Keeps only the text after the last backslash, so "C:\Apps\tool.exe" gives
                ' "tool.exe". A value with no backslash gets index -1 + 1 = 0 and is kept whole.
                win10.Add(data("file").ToString.Substring(data("file").ToString.LastIndexOf("\"c) + 1))
            End While
            data.Close()
        Catch ex As Exception

        End Try

        ' Distinct collapses rows whose paths end in the same file name into one entry.
        settings.Additional.Win10 = win10.Distinct.ToList
    End Sub

    ''' <summary>
    ''' Refreshes the list before serializing it. On failure it logs the error, shows a message box
    ''' and ends the whole application instead of returning.
    ''' </summary>
    Public Function GetUpdatedWin10List() As String
        Try
            SetAdditionalWin10()

            Return JsonConvert.SerializeObject(settings.Additional.Win10)
        Catch ex As Exception
            WriteError(ex)
            MsgBox("ZenriDex Blocker couldn't send the latest Windows 10 apps to the web application. Try opening ZenriDex Blocker in a few seconds.", MsgBoxStyle.Exclamation, "Error Sending Windows 10 Apps List")
            End
        End Try
    End Function

    Private Sub SetAdditionalUsers()
        ' The case-insensitive set stores names that differ only by letter case once.
        Dim users As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Try
            Dim mainKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList")
            For Each key As String In mainKey.GetSubKeyNames()
                ' Only SIDs with the S-1-5-21- prefix are read, which keeps local and domain user
                ' accounts and passes over the built-in service SIDs.
                If key.StartsWith("S-1-5-21-") Then
                    Dim profilePath As String = TryCast(mainKey.OpenSubKey(key).GetValue("ProfileImagePath"), String)
                    If Not String.IsNullOrEmpty(profilePath) Then
                        Dim user As String = Path.GetFileName(profilePath)
                        ' The profile folder name is taken as the user name. Built-in and default
                        ' profile folders are skipped by comparing it in lower case.
                        Select Case user.ToLowerInvariant()
                            Case "systemprofile", "localservice", "networkservice", "default", "default user", "defaultuser0", "defaultuser100000", "defaultuser100001", "defaultaccount", "wdagutilityaccount", "wsiaccount", "public"
                                Continue For
                            Case Else
                                users.Add(user)
                        End Select
                    End If
                End If
            Next
        Catch
        End Try

        ' Any exception in the loop stops the scan, but names gathered before it are still stored.
        settings.Additional.Users = users.ToList()
    End Sub

    ''' <summary>
    ''' Runs netsh with no window and reads its full output. It returns each saved wireless profile
    ''' name on its own line, or an empty string if none are found.
    ''' </summary>
    Public Function GetNetworks() As String
        Dim ssidList As New List(Of String)

        Dim psi As ProcessStartInfo = New ProcessStartInfo("netsh", "wlan show profiles") With {
            .RedirectStandardOutput = True,
            .UseShellExecute = False,
            .CreateNoWindow = True
        }

        Using proc As Process = Process.Start(psi)
            Using reader As StreamReader = proc.StandardOutput
                Dim lines() As String = reader.ReadToEnd().Split({Environment.NewLine}, StringSplitOptions.None)
                ' Captures everything after the colon on lines carrying the label. For example, "
                ' All User Profile     : HomeNet " gives "HomeNet" after Trim.
                Dim profileRegex As Regex = New Regex("All User Profile\s*:\s*(.*)")

                For Each line As String In lines
                    Dim profileMatch As Match = profileRegex.Match(line)

                    If profileMatch.Success Then
                        ssidList.Add(profileMatch.Groups(1).Value.Trim())
                    End If
                Next
            End Using
        End Using

        Return String.Join(Environment.NewLine, ssidList)
    End Function

    Private Sub SetWindowTitle()
        ' "free" and "trialed" produce the same title, and any other status leaves the current
        ' title unchanged. The "0.0#" format always shows one decimal place and at most two, so 2
        ' prints as "2.0" and 2.51 as "2.51".
        Select Case settings.Additional.ProStatus
            Case "free"
                Text = "ZenriDex Blocker Free (v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & ")"
            Case "trial"
                ' TrialEnd holds five comma-separated integers: year, month, day, hour and minute.
                ' Seconds are fixed at 0, and the date is shown in the user's long date and short
                ' time format.
                Dim subs As String() = Tools.Split(settings.Additional.TrialEnd, ",")
                Dim trial_end As Date = New Date(CInt(subs(0)), CInt(subs(1)), CInt(subs(2)), CInt(subs(3)), CInt(subs(4)), 0)
                Text = "ZenriDex Blocker (Pro trial ends: " & trial_end.ToString("f", CultureInfo.CurrentCulture) & ") (v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & ")"
            Case "trialed"
                Text = "ZenriDex Blocker Free (v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & ")"
            Case "pro"
                Text = "ZenriDex Blocker Pro (v" & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & ")"
            Case Else
        End Select
    End Sub

    Private Function GetThemeFromOS() As String
        Try
            ' A value of 1 gives "light" and any other number gives "dark". If reading the value
            ' throws, the fallback below returns "light".
            If CInt(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", False).GetValue("AppsUseLightTheme")) = 1 Then
                Return "light"
            Else
                Return "dark"
            End If
        Catch ex As Exception

        End Try

        Return "light"
    End Function

    Private Function GetTaskBarThemeFromOS() As String
        Try
            ' Same rule as GetThemeFromOS, but it reads the taskbar and system value
            ' SystemUsesLightTheme instead of the app value.
            If CInt(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", False).GetValue("SystemUsesLightTheme")) = 1 Then
                Return "light"
            Else
                Return "dark"
            End If
        Catch ex As Exception

        End Try

        Return "light"
    End Function

    Public Function SendSettings() As String
        Try
            ' Serializes the whole settings object as it currently stands, without refreshing any
            ' part of it first.
            Return JsonConvert.SerializeObject(settings)
        Catch ex As Exception
            WriteError(ex)
            ' An empty string, not an exception, signals failure to the caller; the error has
            ' already been logged.
            Return ""
        End Try
    End Function

    Public Function SendAllowanceUpdate() As String
        Try
            ' Allowances are recalculated before serializing, so the JSON reflects the current
            ' values rather than the last computed ones.
            CalculateAllowances()

            Return JsonConvert.SerializeObject(allowances)
        Catch ex As Exception
            WriteError(ex)
            Return ""
        End Try
    End Function

End Class
