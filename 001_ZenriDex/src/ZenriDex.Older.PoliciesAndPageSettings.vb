Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices

Partial Public Class ZenriDex
    Inherits Form

    'Other window variables
    'Incognito blocking

    'Allowances

    'Block database service

#Region "Group Settings Procedures"
    'CAUTION: May have some false negatives for the specific Incognito settings, however IncognitoModeAvailability is the important one that overrides both if you are this far in to tracking it

    'For Chrome incognito settings
    Private Sub SetChromeIncognito()
        ' The four checks run in a fixed order (machine IncognitoEnabled, user IncognitoEnabled,
        ' machine IncognitoModeAvailability, user IncognitoModeAvailability), and the first match
        ' sets the flag and returns. Each check has its own Try, so a value that can't convert to
        ' Integer only skips that one check.
        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoEnabled") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoEnabled"), Integer) = 0 Then
                ignoreChromeIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            ' Same test against the current-user hive; GetCURegistryKey is called with False on
            ' every read here.
            If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoEnabled") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoEnabled"), Integer) = 0 Then
                ignoreChromeIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            ' A value of 1 here counts as private mode being unavailable, whatever
            ' IncognitoEnabled holds.
            If GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoModeAvailability") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\Google\Chrome").GetValue("IncognitoModeAvailability"), Integer) = 1 Then
                ignoreChromeIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            If GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoModeAvailability") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\Google\Chrome", False).GetValue("IncognitoModeAvailability"), Integer) = 1 Then
                ignoreChromeIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try
        ' Reached only when no check matched or every check threw, so the flag is never left at a
        ' previous run's value.
        ignoreChromeIncognito = False
    End Sub

    'For Brave incognito settings
    Private Sub SetBraveIncognito()
        ' Same four-step order as the other incognito check, using this browser's own policy key:
        ' IncognitoEnabled = 0 first, then IncognitoModeAvailability = 1, machine before user each
        ' time.
        Try
            If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoEnabled") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoEnabled"), Integer) = 0 Then
                ignoreBraveIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoEnabled") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoEnabled"), Integer) = 0 Then
                ignoreBraveIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try


        Try
            If GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoModeAvailability") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\BraveSoftware\Brave").GetValue("IncognitoModeAvailability"), Integer) = 1 Then
                ignoreBraveIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            If GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoModeAvailability") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\BraveSoftware\Brave", False).GetValue("IncognitoModeAvailability"), Integer) = 1 Then
                ignoreBraveIncognito = True
                Return
            End If
        Catch ex As Exception
        End Try
        ' No policy matched, so private windows still need blocking.
        ignoreBraveIncognito = False
    End Sub

    ' For where Edge and private windows
    Private Sub SetEdgePrivateWindows()
        ' Five tests, first match wins: InPrivateModeAvailability = 1 (machine, then user),
        ' InPrivateEnabled = 0 (machine, then user), then the parental-controls file.
        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateModeAvailability"), Integer) = 1 Then
                ignoreEdgePrivateWindows = True
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateModeAvailability") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateModeAvailability"), Integer) = 1 Then
                ignoreEdgePrivateWindows = True
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            If GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\Microsoft\Edge").GetValue("InPrivateEnabled"), Integer) = 0 Then
                ignoreEdgePrivateWindows = True
                Return
            End If
        Catch ex As Exception
        End Try
        Try
            If GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateEnabled") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\Microsoft\Edge", False).GetValue("InPrivateEnabled"), Integer) = 0 Then
                ignoreEdgePrivateWindows = True
                Return
            End If
        Catch ex As Exception
        End Try

        Try
            ' Last fallback: a managed child account for this user also counts as covering private
            ' windows.
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Microsoft\Windows\Parental Controls\settings\settings.bin") Then
                Dim content = Nothing
                Try
                    ' Null characters are removed before the text is parsed as JSON.
                    content = File.ReadAllText(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Microsoft\Windows\Parental Controls\settings\settings.bin").Replace(vbNullChar, "")
                Catch ex As Exception
                    ' An unreadable file becomes an empty object. Indexing ChildAccounts on it
                    ' then yields Nothing and the next index throws, so control ends at the outer
                    ' Catch and the flag becomes False.
                    content = "{}"
                End Try
                Dim sid = UserPrincipal.Current.Sid.ToString()
                Dim result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(CStr(content))
                ' All three of IsManagedUser, Enabled and ActivityReportingEnabled must be true
                ' for the account keyed by this user's SID. A missing SID entry throws and is
                ' treated as no match.
                If CBool(result("ChildAccounts")(sid)("IsManagedUser")) = True AndAlso CBool(result("ChildAccounts")(sid)("Enabled")) = True AndAlso CBool(result("ChildAccounts")(sid)("ActivityReportingEnabled")) = True Then
                    ignoreEdgePrivateWindows = True
                    Return
                End If
            End If
        Catch ex As Exception
        End Try
        ignoreEdgePrivateWindows = False

    End Sub
#End Region

#Region "Additional Settings Functions"
    Private Sub SetAdditionalUpdate()
        ' Reset first, so no connection, a fetch error or a body that won't parse all leave
        ' "false". The field holds the strings "true" and "false", not a Boolean.
        settings.Additional.UpdateAvailable = "false"
        Try
            If CheckConnection() = True Then
                ' The body is parsed with the invariant culture, so a dot is always the decimal
                ' separator.
                Dim latestVersion = Double.Parse(Regex.Replace(GetHTML("https://updates.example/version/windows/"), "\s+", String.Empty), CultureInfo.InvariantCulture)
                ' Example: current 9.1, published 9.2 gives "true"; an equal or older published
                ' number leaves "false".
                If latestVersion > currentVersion Then
                    settings.Additional.UpdateAvailable = "true"
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SetAdditionalWin10()
        Dim win10 As New List(Of String)
        Try
            ' Every row of the apps table in the block database is read.
            Using command As New SQLiteCommand("Select * FROM apps", dbService), reader As SQLiteDataReader = command.ExecuteReader
                While reader.Read()
                    ' Keeps the text after the last backslash. For "C:\x\app.exe" that is "app.exe";
                    ' with no backslash, LastIndexOf gives -1, so the start is 0 and the whole string
                    ' is kept.
                    win10.Add(reader("file").ToString().Substring(reader("file").ToString().LastIndexOf("\"c) + 1))
                End While
            End Using
        Catch ex As Exception
        End Try
        ' Runs even after an exception, so any names read before the failure are kept. Distinct
        ' drops repeated file names.
        settings.Additional.Win10 = win10.Distinct().ToList
    End Sub

    Public Function GetUpdatedWin10List() As String
        Try
            SetAdditionalWin10()
            Return Newtonsoft.Json.JsonConvert.SerializeObject(settings.Additional.Win10)
        Catch ex As Exception
            ' On failure the error is logged, the user is warned, and End stops the whole
            ' application, so callers never get a return value in that case.
            WriteError(ex)
            MsgBox("ZenriDex Blocker couldn't send the latest Windows 10 apps to the web application. Try opening ZenriDex Blocker in a few seconds.", vbExclamation, "Error Sending Windows 10 Apps List")
            End
        End Try
    End Function

    Private Sub SetAdditionalUsers()
        Dim users As New List(Of String)
        ' Enumerates the local machine's entries through the WinNT directory provider. Nothing
        ' here catches errors, so any exception reaches the caller.
        Using d As New DirectoryEntry("WinNT://" & Environment.MachineName)
            For Each child As DirectoryEntry In d.Children
                Using child
                    ' Only entries of schema class User are kept, minus three fixed built-in account
                    ' names.
                    If child.SchemaClassName = "User" AndAlso child.Name <> "WDAGUtilityAccount" AndAlso child.Name <> "DefaultAccount" AndAlso child.Name <> "defaultuser0" Then
                        users.Add(child.Name)
                    End If
                End Using
            Next
        End Using
        ' Replaces the whole list instead of merging with the old one.
        settings.Additional.Users = users
    End Sub

    Public Function GetNetworks() As String
        Dim networks As New List(Of String)
        ' Shows no window and redirects output, which requires UseShellExecute = False.
        Dim startInfo As New ProcessStartInfo("netsh", "wlan show profiles")
        startInfo.RedirectStandardOutput = True
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True

        Using proc As Process = Process.Start(startInfo)
            Using reader As StreamReader = proc.StandardOutput
                ' The full output is read first, then split on the platform newline.
                Dim output As String = reader.ReadToEnd()
                Dim lines As String() = output.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                ' Group 1 captures everything after the colon on lines carrying this exact English
                ' label; other lines are ignored.
                Dim profileRegex As New Regex("All User Profile\s*:\s*(.*)")
                For Each line As String In lines
                    Dim profileMatch As Match = profileRegex.Match(line)
                    If profileMatch.Success Then
                        networks.Add(profileMatch.Groups(1).Value.Trim())
                    End If
                Next
            End Using
        End Using

        ' One profile name per line; an empty string when nothing matched.
        Return String.Join(Environment.NewLine, networks)
    End Function

    Private Sub SetWindowTitle()
        ' Any status other than these four leaves the title unchanged. "trialed" gets the same
        ' title as "free".
        Select Case settings.Additional.ProStatus
            Case "free"
                Me.Text = "ZenriDex Blocker Free (v" + currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) + ")"
            Case "trial"
                Dim trialEnd = Tools.Split(settings.Additional.TrialEnd, New String() {","})
                ' The TrialEnd pieces are read in order as year, month, day, hour and minute, with
                ' seconds fixed at 0. Too few pieces or a non-number throws from here.
                Dim trialEndDate = New Date(CType(trialEnd(0), Integer), CType(trialEnd(1), Integer), CType(trialEnd(2), Integer), CType(trialEnd(3), Integer), CType(trialEnd(4), Integer), 0)
                ' "f" gives the long date with the short time in the user's culture, while the
                ' version uses the invariant culture: 9 shows as "9.0" and 9.2 as "9.2".
                Me.Text = "ZenriDex Blocker (Pro trial ends: " + trialEndDate.ToString("f", CultureInfo.CurrentCulture) + ") (v" + currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) + ")"
            Case "trialed"
                Me.Text = "ZenriDex Blocker Free (v" + currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) + ")"
            Case "pro"
                Me.Text = "ZenriDex Blocker Pro (v" + currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) + ")"
        End Select
    End Sub

    ' Get theme, default to dark
    Private Function GetThemeFromOS() As String
        Try
            ' Any value other than 1 means dark. A missing value comes back as Nothing and
            ' converts to 0, so it also gives dark. An exception skips to the light result below.
            If CType(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", False).GetValue("AppsUseLightTheme"), Integer) <> 1 Then
                Return "dark"
            End If
        Catch ex As Exception

        End Try
        Return "light"
    End Function

    Private Function GetTaskBarThemeFromOS() As String
        Try
            ' Same rule as GetThemeFromOS, but it reads SystemUsesLightTheme, the system-wide
            ' setting, instead of the apps setting.
            If CType(GetCURegistryKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", False).GetValue("SystemUsesLightTheme"), Integer) <> 1 Then
                Return "dark"
            End If
        Catch ex As Exception

        End Try
        Return "light"
    End Function

#End Region

#Region "Misc Procedures"

    'Converts the current configuration of ZenriDex to JSON and sends it to APP
    Public Function SendSettings() As String
        Try
            ' Serializes the whole settings object. On failure the error is logged and an empty
            ' string is returned instead of throwing.
            Return Newtonsoft.Json.JsonConvert.SerializeObject(settings)
        Catch ex As Exception
            WriteError(ex)
            Return ""
        End Try
    End Function

    Public Function SendAllowanceUpdate() As String
        Try
            ' Allowances are recomputed first, so the JSON reflects their current values; any
            ' failure there also gives an empty string.
            CalculateAllowances()
            Return Newtonsoft.Json.JsonConvert.SerializeObject(allowances)
        Catch ex As Exception
            WriteError(ex)
            Return ""
        End Try
    End Function

#End Region


End Class
