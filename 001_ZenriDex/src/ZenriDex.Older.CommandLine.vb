' Command-line control for the blocker form. HandleCommandLineArguments reads args(1) as the
' command name and never reads args(0). One Select Case then lists, queries, creates, edits,
' starts, stops and pauses entries of settings.Blocks. Device blocks live in the same dictionary
' under keys that begin "Frozen Turkey,", so most commands first resolve a typed name to either
' the bare key or the prefixed key. Commands that change state mostly edit settings, call
' WriteSettingsToDatabase, then PipeSettingsReloadMessage, then ForceSettingsReload only when the
' code runs inside the already open window; start commands hand the change to QuickStart or
' QuickStartFrozen instead. A global password and its strict-mode tag list decide which commands
' are refused, and TimedLockOver lets the helper-timer stop check whether a stored end time has
' passed.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Management
Imports System.Threading
Imports System.Globalization
Imports Newtonsoft.Json
Imports System.DirectoryServices.AccountManagement

Partial Public Class ZenriDex
    Inherits Form


    ''' <summary>
    ''' Runs one command. secondInstance is True when the arguments were forwarded to a window that
    ''' is already running, and False when this process exists only to carry out the command; in
    ''' that case the process ends after the Select unless the chosen case clears endProcess. Most
    ''' cases catch their own index and parse errors, and anything that still escapes is swallowed
    ''' by the outer Try. -toggle calls this method again with a built argument array, so every rule
    ''' below also applies to toggled blocks.
    ''' </summary>
    Public Sub HandleCommandLineArguments(args() As String, secondInstance As Boolean)
        ' Only -first-run and -show-extension-install set this. It is read after the outer Try, so
        ' the window still opens if a later step throws, but only when the case actually reached
        ' its assignment.
        Dim showApp As Boolean = False
        Try

            ' With fewer than two elements there is no command, and the Else branch at the bottom
            ' only brings an existing window forward for a second instance.
            If args.Count > 1 Then

                ' A standalone command process exits when the command is done, while a running
                ' window that received forwarded arguments must stay alive. Cases that need the
                ' standalone process to keep running, such as -tray, set this back to False.
                Dim endProcess As Boolean = Not (secondInstance)

                ' With -1 the Win32 AttachConsole call attaches to the console of the parent
                ' process, so Console.WriteLine output from this windowed program appears in the
                ' terminal that launched it. The blank line written next separates that output
                ' from the shell prompt.
                AttachConsole(-1)

                Console.WriteLine(vbCrLf)

                ' Command names and, further down, block names are compared exactly and
                ' case-sensitively. Anything unmatched falls through to Case Else, which prints
                ' only the help hint.
                Select Case args(1)
                    Case "-end"

                        ' Resources are released first, then the End statement terminates the
                        ' process at once, even when secondInstance is True, so the end-of-command
                        ' handling after the Select never runs for this case.
                        DisposeOpenObjects()
                        End

                    Case "-tray"

                        ' Hides the window and removes its taskbar button. endProcess is cleared
                        ' so a first instance keeps running in the background instead of exiting.
                        Me.ShowInTaskbar = False
                        Me.Hide()

                        endProcess = False

                    Case "-first-run"

                        ' firstRun is a form field that this method only sets. showApp makes the
                        ' window open after the Try, and clearing endProcess keeps the process
                        ' alive to show it.
                        firstRun = True
                        showApp = True
                        endProcess = False

                    Case "-show-extension-install"

                        ' Passes the browser install list and the string "true" to the page
                        ' script. If this call throws, the two assignments below are skipped, the
                        ' outer Catch swallows the error, and the window is not opened.
                        web.Document.InvokeScript("ForceExtensionInstall", {GetBrowserInstallList(), "true"})

                        showApp = True
                        endProcess = False

                    Case "-notify"

                        Try
                            ' Title and description are positional. A missing one throws an index
                            ' error, which the inner Catch turns into the help hint without
                            ' showing anything.
                            Dim notificationTitle As String = args(2)
                            Dim notificationDescription As String = args(3)

                            ' The notification runs on a thread-pool task, so this case does not
                            ' wait for it. endProcess is not cleared here, so a standalone process
                            ' goes straight on to its end-of-command handling.
                            Task.Factory.StartNew(Sub() ShowNotification(notificationTitle, notificationDescription))
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-list-blocks"

                        ' These are ANSI escape sequences: ESC[1;32m switches to bold green and
                        ' ESC[0m resets, wrapped around the two section headings only.
                        Dim greenStart As String = Chr(27) & "[1;32m"
                        Dim greenEnd As String = Chr(27) & "[0m"

                        ' Listing is refused only when a global password is set and strict mode is
                        ' either "true", meaning everything is protected, or a comma list that
                        ' includes the "overview" tag. Exit Select then jumps to the
                        ' end-of-command handling, so a standalone process still exits normally.
                        If settings.Options.Password <> "" Then
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, {","}).Contains("overview") Then
                                Console.WriteLine("Error: Permission denied. Status of blocks is password protected." & vbCrLf)
                                Exit Select
                            End If
                        End If

                        Dim standardBlocksList As New List(Of String)
                        Dim deviceBlocksList As New List(Of String)

                        ' Sorts blocks under two headings by key. The bare "Frozen Turkey" key and
                        ' every key starting "Frozen Turkey," count as device blocks; all others
                        ' count as website and app blocks. Within each heading the order is the
                        ' enumeration order of settings.Blocks.
                        For Each blockPair As KeyValuePair(Of String, Block) In settings.Blocks

                            Dim blockName As String = blockPair.Key

                            If blockPair.Key = "Frozen Turkey" OrElse blockPair.Key.StartsWith("Frozen Turkey,") Then
                                If blockPair.Key.StartsWith("Frozen Turkey,") Then
                                    ' Drops the 14-character prefix "Frozen Turkey," so the user
                                    ' sees the name they typed. For example, "Frozen Turkey,Night"
                                    ' is listed as "Night", while the bare key is listed with its
                                    ' full text.
                                    blockName = blockName.Substring(14)
                                End If
                                deviceBlocksList.Add(blockName)
                            Else
                                standardBlocksList.Add(blockName)
                            End If

                        Next

                        ' Both headings are printed even when their list is empty, so the output
                        ' shape is the same for every configuration.
                        Console.WriteLine(greenStart & "Website & App Blocks" & greenEnd)
                        For Each item In standardBlocksList
                            Console.WriteLine(item)
                        Next

                        Console.WriteLine(vbCrLf & greenStart & "Device Blocks" & greenEnd)
                        For Each item In deviceBlocksList
                            Console.WriteLine(item)
                        Next

                    Case "-status"

                        If settings.Options.Password <> "" Then
                            ' Uses the same "overview" tag gate as -list-blocks, so a strict
                            ' password hides both the list of blocks and the state of any single
                            ' block.
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, {","}).Contains("overview") Then
                                Console.WriteLine("Error: Permission denied. Status of blocks is password protected." & vbCrLf)
                                Exit Select
                            End If
                        End If

                        Try
                            ' A missing name throws here and lands in the Catch below. Arrays
                            ' built from a real command line hold no Nothing entries, so the Else
                            ' branch is reached only when a caller builds the array itself.
                            Dim selectedBlock As String = args(2)

                            If selectedBlock IsNot Nothing Then

                                'an invalid blockName will cause nothing to run
                                Dim blockName As Object = Nothing

                                ' The exact key wins over the prefixed key. If both "Work" and
                                ' "Frozen Turkey,Work" exist, "-status Work" reports the website
                                ' and app block.
                                If settings.Blocks.ContainsKey(selectedBlock) Then
                                    blockName = selectedBlock
                                ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & selectedBlock) Then
                                    blockName = "Frozen Turkey," & selectedBlock
                                End If

                                If blockName IsNot Nothing AndAlso settings.Blocks(blockName) IsNot Nothing Then

                                    ' Enabled is stored as a string, so any value other than
                                    ' exactly "true", including an empty one, reports Disabled.
                                    If settings.Blocks(blockName).Enabled = "true" Then
                                        Console.WriteLine("Enabled")
                                    Else
                                        Console.WriteLine("Disabled")
                                    End If

                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-add-block"

                        If settings.Options.Password <> "" Then
                            ' Editing commands use the "newwebs" tag. The same tag also gates
                            ' -add-device-block, -add, and the user form of -stop.
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, {","}).Contains("newwebs") Then
                                Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbCrLf)
                                Exit Select
                            End If
                        End If

                        Try
                            ' The new block's name is taken verbatim from args(2), spaces
                            ' included, because the shell has already removed any quotes around
                            ' it.
                            Dim selectedBlock As String = args(2)

                            If selectedBlock IsNot Nothing Then

                                ' A name is rejected if it already exists as a key, if it already
                                ' exists as the suffix of a device key, or if it is the bare
                                ' device key. This keeps the exact-then-prefixed lookup used by
                                ' -status, -stop, -start and -toggle unambiguous for names created
                                ' here.
                                If Not settings.Blocks.ContainsKey(selectedBlock) AndAlso Not settings.Blocks.ContainsKey("Frozen Turkey," & selectedBlock) AndAlso selectedBlock <> "Frozen Turkey" Then

                                    ' New blocks start disabled, continuous and with Lock "none".
                                    ' LockUnblock and RestartUnblock are set to "true", which the
                                    ' helper forms of -stop read, and Users is "all". Every list
                                    ' is created empty, so later commands such as -add can append
                                    ' to them without null checks.
                                    Dim newBlock As New Block With {
                                        .Enabled = "false",
                                        .Autostart = "none",
                                        .Type = "continuous",
                                        .StartTime = "",
                                        .PomodoroTime = "",
                                        .Timer = "",
                                        .Lock = "none",
                                        .LockUnblock = "true",
                                        .RestartUnblock = "true",
                                        .Break = "none",
                                        .Password = "",
                                        .RandomTextLength = "",
                                        .Window = "",
                                        .Users = "all",
                                        .Web = New List(Of String),
                                        .Exceptions = New List(Of String),
                                        .Apps = New List(Of String),
                                        .Schedule = New List(Of Schedule),
                                        .CustomUsers = New List(Of String)
                                    }

                                    newBlock.Exceptions.Add("file://*.*")
                                    settings.Blocks.Add(selectedBlock, newBlock)
                                    ' The block is saved before the reload message is sent, so
                                    ' anything that reloads in response reads the added block.
                                    ' ForceSettingsReload is needed only when this code runs
                                    ' inside the open window.
                                    WriteSettingsToDatabase()
                                    PipeSettingsReloadMessage()
                                    If secondInstance Then ForceSettingsReload()

                                Else
                                    Console.WriteLine("Error: Invalid block name. This block name is already used." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-add-device-block"

                        If settings.Options.Password <> "" Then
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, {","}).Contains("newwebs") Then
                                Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbCrLf)
                                Exit Select
                            End If
                        End If

                        Try

                            ' Device blocks default to the "lock" action. A third argument of
                            ' -sign-out or -shut-down switches the action; any other value, or no
                            ' value, keeps "lock".
                            Dim turkeyType As String = "lock"

                            Try

                                ' A missing args(3) throws here, and the empty Catch keeps the
                                ' default. That is what makes the action argument optional, while
                                ' an unknown value is silently ignored.
                                If args(3) = "-sign-out" Then
                                    turkeyType = "logoff"
                                ElseIf args(3) = "-shut-down" Then
                                    turkeyType = "shutdown"
                                End If

                            Catch ex As Exception

                            End Try

                            Dim selectedBlock As String = args(2)

                            If selectedBlock IsNot Nothing Then

                                ' Rejects names already used as a plain key or as a device suffix.
                                ' The block itself is stored under the prefixed key, so "Night"
                                ' becomes "Frozen Turkey,Night".
                                If Not settings.Blocks.ContainsKey(selectedBlock) AndAlso Not settings.Blocks.ContainsKey("Frozen Turkey," & selectedBlock) Then

                                    Dim newFrozenTurkey As New Block
                                    newFrozenTurkey.Enabled = "false"
                                    newFrozenTurkey.Autostart = "none"
                                    newFrozenTurkey.Type = "continuous"
                                    newFrozenTurkey.StartTime = ""
                                    newFrozenTurkey.PomodoroTime = ""
                                    newFrozenTurkey.Timer = ""
                                    newFrozenTurkey.Lock = "none"
                                    newFrozenTurkey.LockUnblock = "true"
                                    newFrozenTurkey.RestartUnblock = "true"
                                    newFrozenTurkey.Break = "none"
                                    newFrozenTurkey.Password = ""
                                    newFrozenTurkey.RandomTextLength = ""
                                    newFrozenTurkey.Window = ""
                                    newFrozenTurkey.Users = "all"
                                    newFrozenTurkey.Web = New List(Of String)
                                    newFrozenTurkey.Exceptions = New List(Of String)
                                    ' The chosen action is encoded as a single app entry,
                                    ' "frozen:lock", "frozen:logoff" or "frozen:shutdown". Unlike
                                    ' -add-block, no exception pattern is seeded.
                                    newFrozenTurkey.Apps = {"frozen:" & turkeyType}.ToList
                                    newFrozenTurkey.Schedule = New List(Of Schedule)
                                    newFrozenTurkey.CustomUsers = New List(Of String)

                                    settings.Blocks.Add("Frozen Turkey," & selectedBlock, newFrozenTurkey)
                                    WriteSettingsToDatabase()
                                    PipeSettingsReloadMessage()
                                    If secondInstance Then ForceSettingsReload()

                                Else
                                    Console.WriteLine("Error: Invalid block name. This block name is already used." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-stop-random-text-break"

                        Try
                            ' The four break commands look the name up exactly, with no
                            ' device-prefix fallback. A device block must therefore be named by
                            ' its full prefixed key.
                            Dim selectedBlock As String = args(2)
                            If selectedBlock IsNot Nothing Then
                                If settings.Blocks(selectedBlock) IsNot Nothing Then

                                    ' The break helper does all the work. This case only adds the
                                    ' in-window reload; it makes no database write or pipe message
                                    ' of its own.
                                    StopRandomTextBreak(selectedBlock)
                                    If secondInstance Then ForceSettingsReload()

                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-start-random-text-unblock"

                        Try
                            Dim selectedBlock As String = args(2)
                            If selectedBlock IsNot Nothing Then
                                If settings.Blocks(selectedBlock) IsNot Nothing Then

                                    ' Same shape as the break-stop case: an exact lookup, then the
                                    ' helper, then the in-window reload when the code runs inside
                                    ' the open window.
                                    StartRandomTextUnblock(selectedBlock)
                                    If secondInstance Then ForceSettingsReload()

                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-stop-delay-break"

                        Try
                            Dim selectedBlock As String = args(2)
                            If selectedBlock IsNot Nothing Then
                                If settings.Blocks(selectedBlock) IsNot Nothing Then

                                    ' Any failure in the lookup or in StopDelayBreak is reported
                                    ' only as the generic help hint by the Catch below.
                                    StopDelayBreak(selectedBlock)
                                    If secondInstance Then ForceSettingsReload()

                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-start-delay-break"

                        Try
                            Dim selectedBlock As String = args(2)
                            If selectedBlock IsNot Nothing Then
                                If settings.Blocks(selectedBlock) IsNot Nothing Then

                                    ' StartDelayBreak receives the exact key. Here, too, the case
                                    ' adds nothing besides the optional in-window reload.
                                    StartDelayBreak(selectedBlock)
                                    If secondInstance Then ForceSettingsReload()

                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-stop"

                        Try
                            ' An args(2) of one of the three "ServiceHubHelper" markers selects a
                            ' helper form, with the block name in args(3) where one is needed; any
                            ' other args(2) is a user stop. A user block named exactly like a
                            ' marker would therefore be routed to the helper form.
                            If args(2) = "ServiceHubHelperTimer" Then

                                Dim selectedBlock As String = args(3)

                                If selectedBlock IsNot Nothing Then
                                    ' Refuses the stop while the block's stored end time is still
                                    ' in the future. TimedLockOver also returns False when neither
                                    ' Timer nor Lock has five fields, so for example a block with
                                    ' Lock "none" and an empty Timer is reported as locked here.
                                    If settings.Blocks(selectedBlock) IsNot Nothing AndAlso Not TimedLockOver(selectedBlock) Then
                                        Console.WriteLine("Error: This block is locked and can't be stopped via command line." & vbCrLf)
                                    ElseIf settings.Blocks(selectedBlock) IsNot Nothing Then

                                        ' The block is switched off, with its start time reset,
                                        ' only when LockUnblock is "true" or the key is a device
                                        ' key. Otherwise it stays enabled and only its lock and
                                        ' timer are cleared below.
                                        If settings.Blocks(selectedBlock).LockUnblock = "true" OrElse selectedBlock = "Frozen Turkey" OrElse selectedBlock.StartsWith("Frozen Turkey,") Then

                                            'reset start time if there's still a time set for the next break
                                            Dim currentTime As DateTime = Now
                                            ' Stored as "year,month,day,hour,minute" with
                                            ' invariant digits and no zero padding, so 9:05 ends
                                            ' in ",9,5". Every StartTime written in this method
                                            ' uses this format.
                                            settings.Blocks(selectedBlock).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)

                                            settings.Blocks(selectedBlock).Enabled = "false"

                                        End If

                                        ' Lock and Timer are cleared on every path that passed the
                                        ' check. The block stops being locked even when it keeps
                                        ' running.
                                        settings.Blocks(selectedBlock).Lock = "none"
                                        settings.Blocks(selectedBlock).Timer = ""

                                        ' Runs after the lock is cleared and before the save, so
                                        ' whatever it changes is included in the same database
                                        ' write.
                                        ClearTimedAutostartIfPast(selectedBlock)

                                        WriteSettingsToDatabase()
                                        PipeSettingsReloadMessage()
                                        If secondInstance Then ForceSettingsReload()

                                    Else
                                        Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                                    End If
                                Else
                                    Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                                End If

                            ElseIf args(2) = "ServiceHubHelperDelay" Then

                                'uses secret ServiceHubHelper to stop a delay lock at the exact right time using command line (since windows task scheduler is only accurate to minutes)

                                Dim selectedBlock As String = args(3)

                                If selectedBlock IsNot Nothing Then
                                    If settings.Blocks(selectedBlock) IsNot Nothing Then

                                        'before stopping the delay, check if delay unblock is true (reset start time)
                                        If Tools.Split(settings.Blocks(selectedBlock).Lock.Substring(settings.Blocks(selectedBlock).Lock.IndexOf(",") + 1), {","})(2) = "true" Then

                                            Dim currentTime As DateTime = Now
                                            settings.Blocks(selectedBlock).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)

                                            'enabled needs to be false so that delays won't resume with an autostart
                                            settings.Blocks(selectedBlock).Enabled = "false"

                                        End If

                                        ' Runs after the optional reset, so the disabled state is
                                        ' already in settings when the delay lock is stopped. The
                                        ' autostart cleanup and the save follow in the same order
                                        ' as the timer form.
                                        StopDelayLock(selectedBlock)

                                        ClearTimedAutostartIfPast(selectedBlock)

                                        WriteSettingsToDatabase()
                                        PipeSettingsReloadMessage()
                                        If secondInstance Then ForceSettingsReload()

                                    Else
                                        Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                                    End If
                                Else
                                    Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                                End If
                            ElseIf args(2) = "ServiceHubHelperRestarted" Then

                                ' Sent after a restart. Every block whose Lock is exactly
                                ' "restart" is released in one pass, and blocks with any other
                                ' lock value are left untouched.
                                For Each blockInstance As KeyValuePair(Of String, Block) In settings.Blocks

                                    If blockInstance.Value.Lock = "restart" Then

                                        ' With RestartUnblock "true" the block is also switched
                                        ' off and must run uninterrupted again later. Otherwise it
                                        ' keeps running with its lock removed.
                                        If blockInstance.Value.RestartUnblock = "true" Then
                                            'reset start time such that the block will need to run uninterrupted for restart again
                                            Dim currentTime As DateTime = Now
                                            blockInstance.Value.StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)

                                            blockInstance.Value.Enabled = "false"
                                        End If

                                        ' Clearing Timer as well as Lock means device blocks
                                        ' released here stop counting as locked by their timer.
                                        blockInstance.Value.Lock = "none"
                                        blockInstance.Value.Timer = ""

                                        ClearTimedAutostartIfPast(blockInstance.Key)

                                    End If

                                Next

                                ' One save and one reload message cover all released blocks. They
                                ' also run when no block held a restart lock, which then just
                                ' rewrites unchanged settings.
                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()
                                If secondInstance Then ForceSettingsReload()

                            Else

                                ' A user stop is allowed when no global password is set, or when
                                ' strict mode is neither "true" nor a list containing "newwebs".
                                ' This is the inverse of the refusal test used by the editing
                                ' commands.
                                If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, {","}).Contains("newwebs")) Then

                                    Dim selectedBlock As String = args(2)

                                    If selectedBlock IsNot Nothing Then

                                        'an invalid blockName will cause nothing to run
                                        Dim blockName As Object = Nothing

                                        ' Uses the same exact-then-prefixed lookup as -status, and
                                        ' the resolved key decides below whether website-and-app
                                        ' or device rules apply.
                                        If settings.Blocks.ContainsKey(selectedBlock) Then
                                            blockName = selectedBlock
                                        ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & selectedBlock) Then
                                            blockName = "Frozen Turkey," & selectedBlock
                                        End If

                                        If blockName IsNot Nothing AndAlso settings.Blocks(blockName) IsNot Nothing Then
                                            ' Stopping a block that is not enabled is reported as
                                            ' an error rather than treated as a no-op.
                                            If settings.Blocks(blockName).Enabled = "true" Then
                                                ' Website and app blocks are judged by Lock alone.
                                                ' Device keys go to the Else branch, where an
                                                ' unfinished Timer also counts as locked.
                                                If blockName <> "Frozen Turkey" AndAlso Not blockName.StartsWith("Frozen Turkey,") Then
                                                    ' "none" is the only Lock value that allows a plain
                                                    ' stop. "password" needs the matching password, and
                                                    ' any other value, such as a timed lock end, is
                                                    ' refused.
                                                    If settings.Blocks(blockName).Lock = "none" Then

                                                        Dim currentTime As DateTime = Now
                                                        settings.Blocks(blockName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                        ' Disabling and resetting the start time together
                                                        ' mean the block counts as freshly stopped at this
                                                        ' minute.
                                                        settings.Blocks(blockName).Enabled = "false"
                                                        ClearTimedAutostartIfPast(blockName)
                                                        WriteSettingsToDatabase()
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance Then ForceSettingsReload()

                                                    ElseIf settings.Blocks(blockName).Lock = "password" Then

                                                        Try
                                                            'password lock

                                                            If args.Length = 5 Then

                                                                ' Expects exactly "-stop Name -password X": args(3)
                                                                ' must be "-password" and args(4) is compared
                                                                ' case-sensitively with the block's stored Password.
                                                                ' -toggle passes only three elements, so a
                                                                ' password-locked block can't be stopped by
                                                                ' toggling; it always gets the parameter-count
                                                                ' error.
                                                                Dim passwordLockType As String = args(3)
                                                                Dim passwordLockPassword As String = args(4)

                                                                If passwordLockType = "-password" Then
                                                                    If settings.Blocks(blockName).Password = passwordLockPassword Then

                                                                        'password is good so we can unlock and set the enabled to false
                                                                        Dim currentTime As DateTime = Now
                                                                        settings.Blocks(blockName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                                        settings.Blocks(blockName).Enabled = "false"

                                                                        ClearTimedAutostartIfPast(blockName)

                                                                        WriteSettingsToDatabase()
                                                                        PipeSettingsReloadMessage()
                                                                        If secondInstance Then ForceSettingsReload()

                                                                    Else
                                                                        Console.WriteLine("Error: Invalid password provided." & vbCrLf)
                                                                    End If

                                                                Else
                                                                    Console.WriteLine("Error: Invalid lock parameter." & vbCrLf)
                                                                End If

                                                            Else
                                                                Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbCrLf)
                                                            End If

                                                        Catch ex As Exception
                                                            Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbCrLf)
                                                        End Try

                                                    Else
                                                        Console.WriteLine("Error: This block is locked and can't be stopped via command line." & vbCrLf)
                                                    End If
                                                Else

                                                    ' A device block counts as unlocked only when Lock
                                                    ' is "none" and its Timer is empty. A device block
                                                    ' with a running timer is refused below, just like a
                                                    ' locked one.
                                                    If settings.Blocks(blockName).Lock = "none" AndAlso settings.Blocks(blockName).Timer = "" Then

                                                        'if it's continuous and no lock then set the start time and enabled false
                                                        Dim currentTime As DateTime = Now
                                                        settings.Blocks(blockName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                        settings.Blocks(blockName).Enabled = "false"
                                                        ClearTimedAutostartIfPast(blockName)
                                                        WriteSettingsToDatabase()
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance Then ForceSettingsReload()

                                                    ElseIf settings.Blocks(blockName).Lock = "password" Then

                                                        Try
                                                            'password lock

                                                            If args.Length = 5 Then

                                                                Dim passwordLockType As String = args(3)
                                                                Dim passwordLockPassword As String = args(4)

                                                                If passwordLockType = "-password" Then
                                                                    If settings.Blocks(blockName).Password = passwordLockPassword Then

                                                                        'password is good so we can unlock and set the enabled to false
                                                                        Dim currentTime As DateTime = Now
                                                                        settings.Blocks(blockName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                                        settings.Blocks(blockName).Enabled = "false"

                                                                        ClearTimedAutostartIfPast(blockName)

                                                                        WriteSettingsToDatabase()
                                                                        PipeSettingsReloadMessage()
                                                                        If secondInstance Then ForceSettingsReload()

                                                                    Else
                                                                        Console.WriteLine("Error: Invalid password provided." & vbCrLf)
                                                                    End If

                                                                Else
                                                                    Console.WriteLine("Error: Invalid lock parameter." & vbCrLf)
                                                                End If

                                                            Else
                                                                Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbCrLf)
                                                            End If

                                                        Catch ex As Exception
                                                            Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbCrLf)
                                                        End Try

                                                    Else
                                                        'if the device block is locked for some reason then don't stop it
                                                        Console.WriteLine("Error: This block is locked and can't be stopped via command line." & vbCrLf)
                                                    End If
                                                End If
                                            Else
                                                Console.WriteLine("Error: Block is not enabled." & vbCrLf)
                                            End If
                                        Else
                                            Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                        End If

                                    Else
                                        Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                                    End If

                                Else
                                    Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbCrLf)
                                End If

                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-pause"

                        Try
                            ' Only this fixed marker in args(2) is accepted, and args(3) then
                            ' chooses between starting and ending the pause. Any other args(2)
                            ' prints the help hint.
                            If args(2) = "CTMsgHostOrServiceHubHelper" Then
                                If args(3) = "start" Then
                                    ' With BlockCharity "true", a start request does nothing at
                                    ' all, including no save and no notification.
                                    If settings.Options.BlockCharity <> "true" Then

                                        ' The pause ends ten minutes from now and is stored with
                                        ' six fields, seconds included, using current-culture
                                        ' digits rather than the invariant culture used for
                                        ' StartTime. For example, 14:55:30 gives an end of
                                        ' ",15,5,30".
                                        Dim pauseTime As DateTime = Now.AddMinutes(10)

                                        'set additional paused for 10 minutes
                                        settings.Additional.Paused = pauseTime.Year.ToString & "," & pauseTime.Month.ToString & "," & pauseTime.Day.ToString & "," & pauseTime.Hour.ToString & "," & pauseTime.Minute.ToString & "," & pauseTime.Second.ToString

                                        WriteSettingsToDatabase()
                                        PipeSettingsReloadMessage()
                                        If secondInstance Then ForceSettingsReload()

                                        ' The notification is shown on this thread after the
                                        ' settings are saved and the reload message is sent.
                                        ShowNotification("Thanks for your donation!", "All blocks are paused for 10 minutes.")

                                    End If
                                Else

                                    ' Any args(3) other than "start" ends the pause by storing
                                    ' "false", whether or not a pause was active, and always shows
                                    ' the resumed notification.
                                    settings.Additional.Paused = "false"

                                    WriteSettingsToDatabase()
                                    PipeSettingsReloadMessage()
                                    If secondInstance Then ForceSettingsReload()

                                    ShowNotification("Your blocks have resumed!", "Thanks for taking a pause for a cause!")
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-start"

                        Try
                            ' A missing name throws and reaches the outer Catch of this case,
                            ' which prints the help hint.
                            Dim selectedBlock As String = args(2)

                            If selectedBlock IsNot Nothing Then

                                Dim blockName As Object = Nothing
                                Dim ignoreStrict As Boolean = False

                                ' A leading backslash, as in "\Night", skips the global password
                                ' check and is removed before lookup. For device blocks it also
                                ' allows -as-is on a block that is not scheduled.
                                If selectedBlock.StartsWith("\") Then
                                    ignoreStrict = True
                                    selectedBlock = selectedBlock.Substring(1)
                                End If

                                ' Starting is gated by the "newblocks" tag rather than "newwebs",
                                ' so a strict list can protect editing and stopping while still
                                ' allowing starts, or the other way round.
                                If Not ignoreStrict AndAlso settings.Options.Password <> "" Then
                                    If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, {","}).Contains("newblocks") Then
                                        Console.WriteLine("Error: Permission denied. Starting blocks is password protected." & vbCrLf)
                                        Exit Select
                                    End If
                                End If

                                'an invalid blockName will cause nothing to run
                                If settings.Blocks.ContainsKey(selectedBlock) Then
                                    blockName = selectedBlock
                                ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & selectedBlock) Then
                                    blockName = "Frozen Turkey," & selectedBlock
                                End If

                                If blockName IsNot Nothing AndAlso settings.Blocks(blockName) IsNot Nothing Then

                                    ' Website and app blocks go through QuickStart. Device keys
                                    ' fall to the Else branch, which goes through QuickStartFrozen
                                    ' with stricter rules about block type.
                                    If blockName <> "Frozen Turkey" AndAlso Not blockName.StartsWith("Frozen Turkey,") Then

                                        ' The argument count picks the form: five elements for
                                        ' "-start Name option value", four for "-start Name
                                        ' -as-is", three for a plain start. Any other count is
                                        ' rejected as invalid lock parameters.
                                        If args.Length = 5 Then

                                            Try
                                                Dim lockType As String = args(3)
                                                Dim lockValue As String = args(4)

                                                ' Every option branch below sends the reload message
                                                ' only after its QuickStart call returns, so the
                                                ' message follows whatever QuickStart changed.
                                                If lockType = "-lock" Then

                                                    ' TryParse here only validates the text; the value
                                                    ' is used later as a number of minutes, so "30"
                                                    ' means a thirty-minute lock.
                                                    If Integer.TryParse(lockValue, Nothing) Then

                                                        ' A Lock of five comma fields is a timed lock end in
                                                        ' "year,month,day,hour,minute" form. Only then is
                                                        ' the new end compared with the stored one.
                                                        If settings.Blocks(blockName).Lock.Split(",").Length = 5 Then

                                                            Dim newLockEnd As DateTime = Now.AddMinutes(Double.Parse(lockValue))

                                                            Dim lockEndSplit() As String = Tools.Split(settings.Blocks(blockName).Lock, {","})
                                                            ' Seconds and milliseconds are set to zero, so a
                                                            ' stored end of ",14,30" means exactly 14:30:00
                                                            ' local time. Non-numeric fields throw and reach the
                                                            ' Catch with the invalid-parameters message.
                                                            Dim lockEndDate As New DateTime(Integer.Parse(lockEndSplit(0)), Integer.Parse(lockEndSplit(1)), Integer.Parse(lockEndSplit(2)), Integer.Parse(lockEndSplit(3)), Integer.Parse(lockEndSplit(4)), 0, 0)

                                                            ' A running timed lock can only be extended. If the
                                                            ' end is 30 minutes away, "-lock 20" is refused and
                                                            ' "-lock 45" is accepted. A disabled block accepts
                                                            ' any length because it is not running.
                                                            If newLockEnd > lockEndDate OrElse settings.Blocks(blockName).Enabled = "false" Then
                                                                QuickStart("command", blockName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance Then ForceSettingsReload()
                                                            Else
                                                                Console.WriteLine("Error: Lock duration must be longer than currently set." & vbCrLf)
                                                            End If

                                                        ElseIf settings.Blocks(blockName).Enabled = "false" OrElse settings.Blocks(blockName).Lock = "none" Then

                                                            'otherwise, if already stopped or no lock set
                                                            QuickStart("command", blockName, lockValue, Nothing)
                                                            PipeSettingsReloadMessage()
                                                            If secondInstance Then ForceSettingsReload()

                                                        Else
                                                            ' Reached when the block is enabled and holds a Lock
                                                            ' that is neither "none" nor a timed end, for
                                                            ' example "password". No new lock is stacked on top
                                                            ' of it.
                                                            Console.WriteLine("Error: A lock is already set for this block." & vbCrLf)
                                                        End If

                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                    End If

                                                ElseIf lockType = "-random-text" Then

                                                    If Integer.TryParse(lockValue, Nothing) Then

                                                        Dim newCharLength As Integer = 0
                                                        ' The second parse fills newCharLength; the first
                                                        ' one only validated. Values outside 1 to 5000,
                                                        ' including 0 and negative numbers, are refused
                                                        ' below.
                                                        Integer.TryParse(lockValue, newCharLength)

                                                        ' Random-text and password locks can only be placed
                                                        ' on a block that is stopped or unlocked, never on
                                                        ' top of an existing lock of any kind.
                                                        If settings.Blocks(blockName).Enabled = "false" OrElse settings.Blocks(blockName).Lock = "none" Then

                                                            If newCharLength > 0 AndAlso newCharLength <= 5000 Then

                                                                'if already stopped, start and lock it
                                                                QuickStart("command-random", blockName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance Then ForceSettingsReload()

                                                            Else
                                                                Console.WriteLine("Error: The new random text length needs to be a number between 1 and 5000." & vbCrLf)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: A lock is already set for this block." & vbCrLf)
                                                        End If

                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                    End If

                                                ElseIf lockType = "-password" Then

                                                    'password locks are only for pro but we do not do a strict password check for command line entry
                                                    If settings.Additional.ProStatus <> "free" And settings.Additional.ProStatus <> "trialed" Then

                                                        ' This branch is reached only when ProStatus is
                                                        ' neither "free" nor "trialed". The password must
                                                        ' not contain a backslash, a double quote or a
                                                        ' single quote, so "ab'c" is refused while "abc" is
                                                        ' passed to QuickStart unchanged.
                                                        If settings.Blocks(blockName).Enabled = "false" OrElse settings.Blocks(blockName).Lock = "none" Then

                                                            'make sure we didn't use weird characters
                                                            If Not lockValue.Contains("\") AndAlso Not lockValue.Contains("""") AndAlso Not lockValue.Contains("'") Then

                                                                'if already stopped, start and lock it
                                                                QuickStart("command-password", blockName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance Then ForceSettingsReload()

                                                            Else
                                                                Console.WriteLine("Error: Your password can not contain \, ', or ""." & vbCrLf)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: A lock is already set for this block." & vbCrLf)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: The password lock requires Blocker Pro." & vbCrLf)
                                                    End If

                                                ElseIf lockType = "-as-is" Then

                                                    ' The value after -as-is must itself have five comma
                                                    ' fields, an end time such as ",18,0". It is passed
                                                    ' to QuickStart as text without parsing, so only the
                                                    ' field count is checked here.
                                                    If lockValue.Split(",").Length = 5 Then

                                                        'a unique way to lock a block "as-is" where we will keep all of it's existing properties and using it's existing lock end time (lockend is already a string)
                                                        QuickStart("command", blockName, "-1", lockValue)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance Then ForceSettingsReload()

                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                    End If

                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                End If

                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                            End Try

                                        ElseIf args.Length = 4 Then

                                            Try
                                                Dim lockType As String = args(3)

                                                ' Without a value, -as-is passes Nothing. Unlike the
                                                ' three-element form, it does not check whether the
                                                ' block is already enabled.
                                                If lockType = "-as-is" Then

                                                    'a unique way to lock a block "as-is" where we will keep all of it's existing properties and using it's existing lock end time (lockend is already a string)
                                                    QuickStart("command", blockName, "-1", Nothing)
                                                    PipeSettingsReloadMessage()
                                                    If secondInstance Then ForceSettingsReload()

                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                End If

                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                            End Try

                                        ElseIf args.Length = 3 Then

                                            ' A plain start passes "0" minutes and is refused
                                            ' while the block is already enabled.
                                            If settings.Blocks(blockName).Enabled = "false" Then

                                                'if no lock command is given then start it for the saved lock time
                                                QuickStart("command", blockName, "0", Nothing)
                                                PipeSettingsReloadMessage()
                                                If secondInstance Then ForceSettingsReload()

                                            Else
                                                Console.WriteLine("Error: This block is already started." & vbCrLf)
                                            End If

                                        Else
                                            Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                        End If

                                    Else

                                        ' Device blocks use the same three forms, but a running
                                        ' end time is read from Timer instead of Lock.
                                        If args.Length = 5 Then

                                            Try
                                                Dim lockType As String = args(3)
                                                Dim lockValue As String = args(4)

                                                If lockType = "-lock" Then

                                                    ' Integer.Parse throws on non-numbers, which lands
                                                    ' in the Catch with the invalid-parameters message.
                                                    ' Zero is refused because the number is the device
                                                    ' block's duration.
                                                    If Integer.Parse(lockValue) <> 0 Then

                                                        ' A Timer of five fields is the end of a running
                                                        ' device block. The same extend-only rule applies as
                                                        ' for website and app locks: a new end must lie
                                                        ' after the stored one unless the block is disabled.
                                                        If settings.Blocks(blockName).Timer.Split(",").Length = 5 Then

                                                            Dim newLockEnd As DateTime = Now.AddMinutes(Double.Parse(lockValue))

                                                            Dim lockEndSplit() As String = Tools.Split(settings.Blocks(blockName).Timer, {","})
                                                            Dim lockEndDate As New DateTime(Integer.Parse(lockEndSplit(0)), Integer.Parse(lockEndSplit(1)), Integer.Parse(lockEndSplit(2)), Integer.Parse(lockEndSplit(3)), Integer.Parse(lockEndSplit(4)), 0, 0)

                                                            ' Without a running Timer, a start is allowed when
                                                            ' the block is disabled, when it is continuous with
                                                            ' an empty Timer, or when it is scheduled with Lock
                                                            ' "none".
                                                            If newLockEnd > lockEndDate OrElse settings.Blocks(blockName).Enabled = "false" Then
                                                                QuickStartFrozen("command", blockName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance Then ForceSettingsReload()
                                                            Else
                                                                Console.WriteLine("Error: Lock duration must be longer than currently set." & vbCrLf)
                                                            End If

                                                        ElseIf settings.Blocks(blockName).Enabled = "false" OrElse (settings.Blocks(blockName).Type = "continuous" AndAlso settings.Blocks(blockName).Timer = "") OrElse (settings.Blocks(blockName).Type = "scheduled" AndAlso settings.Blocks(blockName).Lock = "none") Then

                                                            'otherwise, if already stopped or no lock set
                                                            QuickStartFrozen("command", blockName, lockValue, Nothing)
                                                            PipeSettingsReloadMessage()
                                                            If secondInstance Then ForceSettingsReload()

                                                        Else
                                                            Console.WriteLine("Error: A lock is already set for this block." & vbCrLf)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                    End If

                                                ElseIf lockType = "-random-text" Then

                                                    If Integer.TryParse(lockValue, Nothing) Then

                                                        Dim newCharLength As Integer = 0
                                                        Integer.TryParse(lockValue, newCharLength)

                                                        ' Random-text locks apply only to scheduled device
                                                        ' blocks. Continuous ones get the same message as a
                                                        ' block that is already locked.
                                                        If settings.Blocks(blockName).Type = "scheduled" Then
                                                            If settings.Blocks(blockName).Enabled = "false" OrElse settings.Blocks(blockName).Lock = "none" Then

                                                                If newCharLength > 0 AndAlso newCharLength <= 5000 Then

                                                                    'if already stopped, start and lock it
                                                                    QuickStartFrozen("command-random", blockName, lockValue, Nothing)
                                                                    PipeSettingsReloadMessage()
                                                                    If secondInstance Then ForceSettingsReload()

                                                                Else
                                                                    Console.WriteLine("Error: The new random text length needs to be a number between 1 and 5000." & vbCrLf)
                                                                End If

                                                            Else
                                                                Console.WriteLine("Error: This block is already started or can't be locked with this lock." & vbCrLf)
                                                            End If

                                                        Else
                                                            Console.WriteLine("Error: This block is already started or can't be locked with this lock." & vbCrLf)
                                                        End If

                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                    End If

                                                ElseIf lockType = "-password" Then

                                                    'password locks are only for pro but we do not do a strict password check for command line entry
                                                    If settings.Additional.ProStatus <> "free" And settings.Additional.ProStatus <> "trialed" Then

                                                        ' Password locks follow the same rules as random
                                                        ' text: a paid status, a scheduled device block that
                                                        ' is stopped or unlocked, and no backslash or quote
                                                        ' characters.
                                                        If settings.Blocks(blockName).Type = "scheduled" Then
                                                            If settings.Blocks(blockName).Enabled = "false" OrElse settings.Blocks(blockName).Lock = "none" Then

                                                                'make sure we didn't use weird characters
                                                                If Not lockValue.Contains("\") AndAlso Not lockValue.Contains("""") AndAlso Not lockValue.Contains("'") Then

                                                                    'if already stopped, start and lock it
                                                                    QuickStartFrozen("command-password", blockName, lockValue, Nothing)
                                                                    PipeSettingsReloadMessage()
                                                                    If secondInstance Then ForceSettingsReload()

                                                                Else
                                                                    Console.WriteLine("Error: Your password can not contain \, ', or ""." & vbCrLf)
                                                                End If

                                                            Else
                                                                Console.WriteLine("Error: This block is already started or can't be locked with this lock." & vbCrLf)
                                                            End If

                                                        Else
                                                            Console.WriteLine("Error: This block is already started or can't be locked with this lock." & vbCrLf)
                                                        End If

                                                    Else
                                                        Console.WriteLine("Error: The password lock requires Blocker Pro." & vbCrLf)
                                                    End If

                                                ElseIf lockType = "-as-is" Then

                                                    ' As with website and app blocks, the end time after
                                                    ' -as-is is only checked for five fields and is
                                                    ' handed to QuickStartFrozen as text.
                                                    If lockValue.Split(",").Length = 5 Then

                                                        'a unique way to lock a block "as-is" where we will keep all of it's existing properties and using it's existing lock end time (lockend is already a string)
                                                        QuickStartFrozen("command", blockName, "-1", lockValue)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance Then ForceSettingsReload()

                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                    End If

                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                End If

                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                            End Try

                                        ElseIf args.Length = 4 Then

                                            Try
                                                Dim lockType As String = args(3)

                                                If lockType = "-as-is" Then

                                                    ' Requires a disabled block. Scheduled blocks
                                                    ' qualify directly; other types qualify only when
                                                    ' the name was given with the backslash prefix.
                                                    If settings.Blocks(blockName).Enabled = "false" Then

                                                        If settings.Blocks(blockName).Type = "scheduled" OrElse ignoreStrict Then

                                                            'a unique way to lock a block "as-is" where we will keep all of it's existing properties and using it's existing lock end time (lockend is already a string)
                                                            QuickStartFrozen("command", blockName, "-1", Nothing)
                                                            PipeSettingsReloadMessage()
                                                            If secondInstance Then ForceSettingsReload()

                                                        Else
                                                            Console.WriteLine("Error: This block is already started or can't be started without a lock." & vbCrLf)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: This block is already started or can't be started without a lock." & vbCrLf)
                                                    End If

                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                                End If

                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                            End Try

                                        ElseIf args.Length = 3 Then

                                            ' A plain start only works for a disabled scheduled
                                            ' device block. A continuous device block needs a
                                            ' -lock duration instead.
                                            If settings.Blocks(blockName).Enabled = "false" AndAlso settings.Blocks(blockName).Type = "scheduled" Then

                                                'if no lock command is given then start the scheduled block
                                                QuickStartFrozen("command", blockName, "0", Nothing)
                                                PipeSettingsReloadMessage()
                                                If secondInstance Then ForceSettingsReload()

                                            Else
                                                Console.WriteLine("Error: This block is already started or can't be started without a lock." & vbCrLf)
                                            End If

                                        Else
                                            Console.WriteLine("Error: Lock parameters are invalid." & vbCrLf)
                                        End If

                                    End If

                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-toggle"

                        Try
                            ' A missing name throws and the Catch prints the help hint, before any
                            ' nested call is made.
                            Dim selectedBlock As String = args(2)

                            If selectedBlock IsNot Nothing Then

                                'an invalid blockName will cause nothing to run
                                Dim blockName As Object = Nothing

                                ' This lookup only decides the direction. The original name, not
                                ' the resolved key, goes to the nested call, which resolves it
                                ' again and applies its own permission checks and messages.
                                If settings.Blocks.ContainsKey(selectedBlock) Then
                                    blockName = selectedBlock
                                ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & selectedBlock) Then
                                    blockName = "Frozen Turkey," & selectedBlock
                                End If

                                If blockName IsNot Nothing Then
                                    ' The nested call gets three elements, so a stop cannot pass a
                                    ' password and a start uses the saved lock time. Exit Sub
                                    ' skips this call's end-of-command handling because the nested
                                    ' call already ran it with the same secondInstance.
                                    If settings.Blocks(blockName).Enabled = "true" Then
                                        'pause the running block
                                        HandleCommandLineArguments({"", "-stop", selectedBlock}, secondInstance)
                                        Exit Sub
                                    Else
                                        'start the paused block
                                        HandleCommandLineArguments({"", "-start", selectedBlock}, secondInstance)
                                        Exit Sub
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                End If

                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End If

                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                        End Try

                    Case "-add"

                        ' Uses the same permission test as the user form of -stop: allowed with no
                        ' password, or with strict mode that neither is "true" nor lists
                        ' "newwebs".
                        If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, {","}).Contains("newwebs")) Then

                            Try

                                Dim selectedBlock As String = args(2)

                                ' Device keys are refused before lookup, and the name is then
                                ' looked up exactly, with no prefix fallback.
                                If selectedBlock IsNot Nothing AndAlso selectedBlock <> "Frozen Turkey" AndAlso Not selectedBlock.StartsWith("Frozen Turkey,") Then

                                    If settings.Blocks(selectedBlock) IsNot Nothing Then

                                        Try
                                            Dim tab As String = args(3)
                                            Dim url As String = args(4)

                                            If url.StartsWith("https://") OrElse url.StartsWith("http://") OrElse url.StartsWith("ftp://") Then
                                                If url.Contains("://") Then
                                                    url = url.Substring(url.IndexOf("://") + 3)
                                                End If
                                                If url.StartsWith("www.") Then
                                                    url = url.Substring(4)
                                                End If
                                            End If

                                            If tab = "-web" Then

                                                ' An empty or already listed URL is ignored
                                                ' silently, with no message and no save. The
                                                ' duplicate test is an exact, case-sensitive
                                                ' comparison.
                                                If url <> "" AndAlso Not settings.Blocks(selectedBlock).Web.Contains(url) Then

                                                    settings.Blocks(selectedBlock).Web.Add(url)

                                                    WriteSettingsToDatabase()
                                                    PipeSettingsReloadMessage()
                                                    If secondInstance Then ForceSettingsReload()

                                                End If

                                            ElseIf tab = "-exception" Then

                                                If url <> "" AndAlso Not settings.Blocks(selectedBlock).Exceptions.Contains(url) Then

                                                    ' Exceptions can only be added while the block is
                                                    ' disabled or has Lock "none". Websites need no such
                                                    ' condition.
                                                    If settings.Blocks(selectedBlock).Enabled = "false" OrElse settings.Blocks(selectedBlock).Lock = "none" Then

                                                        settings.Blocks(selectedBlock).Exceptions.Add(url)

                                                        WriteSettingsToDatabase()
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance Then ForceSettingsReload()

                                                    Else
                                                        Console.WriteLine("Error: This block is locked and exceptions can't be added." & vbCrLf)
                                                    End If

                                                Else
                                                    Console.WriteLine("Error: This exception is invalid or was already added." & vbCrLf)
                                                End If

                                            Else
                                                Console.WriteLine("Error: Invalid block tab." & vbCrLf)
                                            End If

                                        Catch ex As Exception
                                            Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                                        End Try

                                    Else
                                        Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbCrLf)
                                    End If

                                Else
                                    Console.WriteLine("Error: Invalid block name. Can not add websites to a device block." & vbCrLf)
                                End If

                            Catch ex As Exception
                                Console.WriteLine("Print available command line arguments using -help" & vbCrLf)
                            End Try

                        Else
                            Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbCrLf)
                        End If

                    Case "-help"

                        Dim greenStart As String = Chr(27) & "[1;32m"
                        Dim greenEnd As String = Chr(27) & "[0m"

                        ' The "0.0#" format prints one or two decimals with a dot in any culture:
                        ' 4 prints "4.0", 4.5 prints "4.5", and 4.25 prints "4.25".
                        Console.WriteLine("ZenriDex Blocker [Version " & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & "]" & vbCrLf &
                                          "Copyright (c) 2025. ZenriDex Software Inc." & vbCrLf)

                        Console.WriteLine("ZenriDex Blocker.exe ..." & vbCrLf)

                        ' The help text covers the user commands only. -end, -tray, -first-run,
                        ' -show-extension-install, -notify, -pause, -start-random-text-unblock and
                        ' the helper forms of -stop are not listed.
                        Console.WriteLine(greenStart & "  -start ""Block Name""" & greenEnd)
                        Console.WriteLine("  Starts the specified block with no lock. Website & App blocks will be" & vbCrLf &
                                        "  blocked at all times. Device blocks will be enabled if scheduled. To start a" & vbCrLf &
                                        "  device block immediately, use the -lock parameter as well." & vbCrLf)

                        Console.WriteLine(greenStart & "  -start ""Block Name"" -as-is" & greenEnd)
                        Console.WriteLine("  Starts the specified block with all previously configured settings, including" & vbCrLf &
                                        "  block type and lock." & vbCrLf)

                        Console.WriteLine(greenStart & "  -start ""Block Name"" -lock X" & greenEnd)
                        Console.WriteLine("  Starts and locks the specified block for X number of minutes" & vbCrLf &
                                        "  (X must be >= minutes left). If the name of a device block is given, X is" & vbCrLf &
                                        "  the duration of the block in minutes." & vbCrLf)

                        Console.WriteLine(greenStart & "  -start ""Block Name"" -password X" & greenEnd)
                        Console.WriteLine("  Starts and locks the specified block with X as the password. Spaces and" & vbCrLf &
                                        "  quotes can't be used when setting a password via the command line. Only" & vbCrLf &
                                        "  scheduled device blocks can be locked using a password." & vbCrLf)

                        Console.WriteLine(greenStart & "  -start ""Block Name"" -random-text X" & greenEnd)
                        Console.WriteLine("  Starts and locks the specified block with X number of random characters" & vbCrLf &
                                        "  (words). Only scheduled device blocks can be locked using random text." & vbCrLf)

                        Console.WriteLine(greenStart & "  -stop ""Block Name""" & greenEnd)
                        Console.WriteLine("  Stops the specified block if unlocked. Device blocks will be disabled if" & vbCrLf &
                                        "  scheduled." & vbCrLf)

                        Console.WriteLine(greenStart & "  -stop ""Block Name"" -password X" & greenEnd)
                        Console.WriteLine("  Stops the specified block if locked with X as the block password." & vbCrLf)

                        Console.WriteLine(greenStart & "  -toggle ""Block Name""" & greenEnd)
                        Console.WriteLine("  Starts or stops the specified block as if -start and -stop were used." & vbCrLf)

                        Console.WriteLine(greenStart & "  -status ""Block Name""" & greenEnd)
                        Console.WriteLine("  Displays if the specified block is enabled or disabled." & vbCrLf)

                        Console.WriteLine(greenStart & "  -list-blocks" & greenEnd)
                        Console.WriteLine("  Displays a list of all blocks." & vbCrLf)

                        Console.WriteLine(greenStart & "  -add-block ""Block Name""" & greenEnd)
                        Console.WriteLine("  Creates a new website & app block with the specified name." & vbCrLf)

                        Console.WriteLine(greenStart & "  -add ""Block Name"" -web ""URL""" & greenEnd)
                        Console.WriteLine("  Adds a URL to the website tab of the specified (non-device) block. The block" & vbCrLf &
                                        "  must already exist." & vbCrLf)

                        Console.WriteLine(greenStart & "  -add ""Block Name"" -exception ""URL""" & greenEnd)
                        Console.WriteLine("  Adds a URL to the exception tab of the specified (non-device) block if" & vbCrLf &
                                        "  unlocked. The block must already exist." & vbCrLf)

                        Console.WriteLine(greenStart & "  -add-device-block ""Block Name""" & greenEnd)
                        Console.WriteLine("  Creates a new device block (lock screen) with the specified name." & vbCrLf)

                        Console.WriteLine(greenStart & "  -add-device-block ""Block Name"" -sign-out" & greenEnd)
                        Console.WriteLine("  Creates a new device block (sign out) with the specified name." & vbCrLf)

                        Console.WriteLine(greenStart & "  -add-device-block ""Block Name"" -shut-down" & greenEnd)
                        Console.WriteLine("  Creates a new device block (shut down) with the specified name." & vbCrLf)

                        Console.WriteLine(greenStart & "  -start-delay-break ""Block Name""" & greenEnd)
                        Console.WriteLine("  Starts the countdown for delay break (if set) for the specified block." & vbCrLf)

                        Console.WriteLine(greenStart & "  -stop-delay-break ""Block Name""" & greenEnd)
                        Console.WriteLine("  Stops a delay break (if started) for the specified block." & vbCrLf)

                        Console.WriteLine(greenStart & "  -stop-random-text-break ""Block Name""" & greenEnd)
                        Console.WriteLine("  Stops a random text break (if started) for the specified block." & vbCrLf)

                    ' An unknown command only prints the hint, and the end-of-command handling
                    ' below still runs.
                    Case Else
                        Console.WriteLine("Print available command line arguments using -help" & vbCrLf)

                End Select

                ' Reached after every case except -end and a resolved -toggle, including Exit
                ' Select refusals. An exception that escapes a case skips this step because the
                ' outer Catch lies outside it.
                If endProcess Then
                    ' SendWait sends an Enter keystroke to the active window, which in a console
                    ' launch brings back the shell prompt after this program's output. It runs
                    ' before the resources are released and End stops the process.
                    SendKeys.SendWait("{ENTER}")
                    DisposeOpenObjects()
                    End
                End If

            Else

                ' A second launch with no command just brings the open window forward. A first
                ' instance with no arguments does nothing here.
                If secondInstance Then

                    OpenWindow(True)

                End If

            End If

        Catch ex As Exception

        End Try

        If showApp = True Then

            ' Runs outside the Try, so an exception thrown while opening the window is not
            ' swallowed by this method.
            OpenWindow(False)

        End If

    End Sub

    ''' <summary>
    ''' True when the block's timed lock (its lock or, for device blocks, its timer, both
    ''' "year,month,day,hour,minute") is over: the helper's stop after a timer asks this.
    ''' </summary>
    Private Function TimedLockOver(selectedBlock As String) As Boolean
        ' Timer is used when it has five fields; otherwise Lock is used. Splitting an empty Timer
        ' gives one element, so a block without a running timer falls back to its Lock.
        Dim lockEndSplit() As String = Tools.Split(If(settings.Blocks(selectedBlock).Timer.Split(",").Length = 5, settings.Blocks(selectedBlock).Timer, settings.Blocks(selectedBlock).Lock), {","})
        ' The end has zero seconds and is compared with local Now, so a stored end of ",14,30"
        ' counts as over from 14:30:00. A Lock such as "none" gives False, and non-numeric fields
        ' throw from Integer.Parse into the caller's Catch.
        Return lockEndSplit.Length = 5 AndAlso New DateTime(Integer.Parse(lockEndSplit(0)), Integer.Parse(lockEndSplit(1)), Integer.Parse(lockEndSplit(2)), Integer.Parse(lockEndSplit(3)), Integer.Parse(lockEndSplit(4)), 0, 0) <= Now
    End Function

End Class
