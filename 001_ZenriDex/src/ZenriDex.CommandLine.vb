' Dispatches command-line switches for the blocker. args(1) picks the action and later elements
' carry the block name and options, and most actions read or change the shared settings.Blocks
' entries. The method runs when this process starts with arguments, and also, with secondInstance
' True, for arguments handed to an instance that is already running; that flag decides whether the
' process ends afterwards and whether ForceSettingsReload follows a change. Most edits keep one
' order: change settings, WriteSettingsToDatabase, PipeSettingsReloadMessage, then the reload when
' secondInstance. Output goes to the parent console, which is attached first and released at the
' Skip label; TimedLockOver answers the helper's timer stop.
Imports System.Globalization

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' args(0) is never read: the switch is args(1) and its parameters follow, so an array holding
    ''' only args(0) counts as no switches and opens the window instead. The -toggle case re-enters
    ''' this method with an empty string in that first slot for the same reason. The outer Catch at
    ''' the end swallows every exception that escapes the cases, so callers never see a failure, and
    ''' such a failure also skips the Skip section and the window opening.
    ''' </summary>
    Public Sub HandleCommandLineArguments(args As String(), secondInstance As Boolean)
        ' Title and Message are filled only by -notify, from args(2) and args(3).
        Dim Title As String
        Dim Message As String
        Try

            ' showApp stays False for every switch except -first-run and -show-extension-install;
            ' with no switches at all it is set True in the Else branch further down.
            Dim showApp As Boolean = False
            ' reopenEverything becomes True only when an instance that is already running receives
            ' no switches, and it is passed on to OpenWindow.
            Dim reopenEverything As Boolean = False

            ' More than one element means at least one switch after args(0). A single element
            ' skips the console work entirely and goes straight to showing the window.
            If args.Count > 1 Then

                '------------------------------------------------------------
                ' enable console
                '------------------------------------------------------------
                Dim endProcess As Boolean = Not secondInstance
                ' endProcess and pressEnter both start as Not secondInstance. A process launched
                ' just to run a switch therefore ends itself and sends Enter afterwards, while an
                ' instance handling forwarded arguments keeps running. Several cases below
                ' override both flags; cases that don't, such as -status, -list-blocks or -help,
                ' keep these defaults.
                Dim pressEnter As Boolean = endProcess
                Try
                    ' -1 asks Windows to attach to the console of the parent process, so Console
                    ' output from this Windows Forms process appears in the shell that launched
                    ' it. A failure, for example when there is no parent console, is ignored and
                    ' the switch still runs.
                    AttachConsole(-1)
                    ' Writing vbNewLine through WriteLine prints blank lines that separate this
                    ' output from whatever the shell already printed.
                    Console.WriteLine(vbNewLine)
                Catch ex As Exception

                End Try


                ' Only the listed switches are acted on; any other value of args(1) reaches Case
                ' Else and prints the help hint.
                Select Case args(1)
                    Case "-end"
                        '------------------------------------------------------------
                        ' end process
                        '------------------------------------------------------------
                        showApp = False
                        ' -end forces endProcess even when secondInstance is True, so whichever
                        ' process handles this switch disposes its objects and exits at the end of
                        ' the method, without sending Enter.
                        endProcess = True
                        pressEnter = False
                    Case "-tray"
                        '------------------------------------------------------------
                        ' when started with tray icon
                        '------------------------------------------------------------
                        showApp = False
                        ' -tray leaves the process running with the window hidden and sends no
                        ' Enter keystroke.
                        endProcess = False
                        pressEnter = False
                    Case "-first-run"
                        '------------------------------------------------------------
                        ' when started with tray icon, but already installed
                        ' previous zenridex
                        '------------------------------------------------------------
                        firstRun = True
                        ' The Global prefix makes name lookup start at the root namespace, so
                        ' ZenriDex resolves to the namespace there rather than to this class of
                        ' the same name. firstRun is set before the FirstRun form is shown, and
                        ' showApp then opens the main window as well.
                        Global.ZenriDex.FirstRun.Show()
                        showApp = True
                        endProcess = False
                        pressEnter = False
                    ' This case needs web.Document to be loaded: if it is Nothing, the script call
                    ' throws into the outer Catch, which skips the Skip section and the window
                    ' opening. The script receives the browser install list and the string "true".
                    Case "-show-extension-install"
                        '------------------------------------------------------------
                        ' display extensions for every browser
                        '------------------------------------------------------------
                        web.Document.InvokeScript("ForceExtensionInstall", {GetBrowserInstallList(), "true"})
                        showApp = True
                        endProcess = False
                        pressEnter = False
                    ' -notify needs both args(2) and args(3); a missing one raises an index error
                    ' that is caught here and answered with the help hint. endProcess is left at
                    ' its default, so a freshly started process still exits after showing the
                    ' notification.
                    Case "-notify"
                        Try
                            Title = args(2)
                            Message = args(3)
                            ShowNotification(Title, Message)
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                        showApp = False
                        pressEnter = False
                    Case "-list-blocks"
                        '------------------------------------------------------------
                        ' This doesn't change any data.
                        '------------------------------------------------------------
                        Dim uiPrefix As String = Chr(&H1B) & "[1;32m"
                        ' The prefix and suffix wrap each heading in ANSI escape sequences that
                        ' start a bold color and then reset it; a console that doesn't interpret
                        ' them shows the raw codes instead.
                        Dim uiSuffix As String = Chr(&H1B) & "[0m"
                        ' Viewing blocks is refused when a password is set and PasswordStrict is
                        ' either "true" or a comma list containing "overview". GoTo Skip still
                        ' runs the Enter keystroke, FreeConsole and the exit check, so a refused
                        ' command ends like any other.
                        If settings.Options.Password <> "" Then
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, ",").Contains("overview") Then
                                Console.WriteLine("Error: Permission denied. Status of blocks is password protected." & vbNewLine)
                                GoTo Skip
                            End If
                        End If
                        ' Blocks are sorted by key into two groups: device blocks are stored under
                        ' "Frozen Turkey" or "Frozen Turkey," followed by a name, and every other
                        ' key is a website and app block. Within each group the order is the
                        ' enumeration order of settings.Blocks.
                        Dim normalBlocks As New List(Of String)
                        Dim deviceBlocks As New List(Of String)
                        For Each pair As KeyValuePair(Of String, Block) In settings.Blocks
                            Dim bName As String = pair.Key
                            If pair.Key = "Frozen Turkey" OrElse pair.Key.StartsWith("Frozen Turkey,") Then
                                If pair.Key.StartsWith("Frozen Turkey,") Then
                                    ' 14 is the length of "Frozen Turkey," so the key "Frozen
                                    ' Turkey,Night" is listed as "Night"; a bare "Frozen Turkey"
                                    ' key is listed unchanged.
                                    bName = bName.Substring(14)
                                End If
                                deviceBlocks.Add(bName)
                            Else
                                normalBlocks.Add(bName)
                            End If
                        Next
                        ' Both headings are printed even when their group is empty, so the output
                        ' shape is always the same two sections.
                        Console.WriteLine(uiPrefix & "Website & App Blocks" & uiSuffix)
                        For Each blockName As String In normalBlocks
                            Console.WriteLine(blockName)
                        Next
                        Console.WriteLine(vbNewLine & uiPrefix & "Device Blocks" & uiSuffix)
                        For Each blockName As String In deviceBlocks
                            Console.WriteLine(blockName)
                        Next
                    Case "-status"
                        '------------------------------------------------------------
                        ' This doesn't change any data.
                        '------------------------------------------------------------
                        If settings.Options.Password <> "" Then
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, ",").Contains("overview") Then
                                Console.WriteLine("Error: Permission denied. Status of blocks is password protected." & vbNewLine)
                                GoTo Skip
                            End If
                        End If
                        Try
                            ' A missing args(2) throws an index error that reaches the Catch below
                            ' and prints the help hint instead of a status.
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                Dim validName = Nothing
                                ' The exact name is tried first and the device-block key second,
                                ' so if a website block and a device block share a display name,
                                ' the website block is the one reported. The same two-step lookup
                                ' is used by -stop, -start and -toggle.
                                If settings.Blocks.ContainsKey(blockName) Then
                                    validName = blockName
                                ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & blockName) Then
                                    validName = "Frozen Turkey," & blockName
                                End If
                                If validName IsNot Nothing AndAlso settings.Blocks(validName) IsNot Nothing Then
                                    ' Enabled is stored as text; only the exact string "true"
                                    ' reports Enabled, and any other value, including an empty
                                    ' one, reports Disabled.
                                    If settings.Blocks(validName).Enabled = "true" Then
                                        Console.WriteLine("Enabled")
                                    Else
                                        Console.WriteLine("Disabled")
                                    End If
                                Else
                                    ' Both an unknown name and a key mapped to Nothing end here.
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -add-block reads only args(2) as the name; any further elements are ignored.
                    Case "-add-block"
                        '-add-block "Block Name"
                        If settings.Options.Password <> "" Then
                            ' Creating blocks is gated on the "newwebs" entry of PasswordStrict,
                            ' or on PasswordStrict being "true", and only when a password exists.
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, ",").Contains("newwebs") Then
                                Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbNewLine)
                                GoTo Skip
                            End If
                        End If
                        Try
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                ' The name is refused if it is already a key, if it is already
                                ' used by a device block under the prefixed key, or if it is the
                                ' bare "Frozen Turkey" key that marks a device block.
                                If Not settings.Blocks.ContainsKey(blockName) AndAlso Not settings.Blocks.ContainsKey("Frozen Turkey," & blockName) AndAlso Not (blockName = "Frozen Turkey") Then
                                    ' New website blocks start disabled, continuous and
                                    ' unscheduled with empty lists. Lock is "spassword" only when
                                    ' a password exists and PasswordStrict is "true" or lists
                                    ' "lock"; otherwise it is "none". LockUnblock and
                                    ' RestartUnblock default to "true", which the -stop helper
                                    ' forms read.
                                    Dim newBlock As New Block With
                                {
                                    .Enabled = "false",
                                    .Autostart = "none",
                                    .Type = "continuous",
                                    .StartTime = "",
                                    .PomodoroTime = "",
                                    .Timer = "",
                                    .Lock = If(settings.Options.Password <> "" AndAlso (settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, ",").Contains("lock")), "spassword", "none"),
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
                                    settings.Blocks.Add(blockName, newBlock)
                                    ' The block is written before the reload message is piped, so
                                    ' the settings are persisted before any reload is requested;
                                    ' when this instance is the one already running,
                                    ' ForceSettingsReload is also called.
                                    WriteSettingsToDatabase()
                                    PipeSettingsReloadMessage()
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                Else
                                    ' The same message covers all three rejections from the check
                                    ' above.
                                    Console.WriteLine("Error: Invalid block name. This block name is already used." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -add-device-block uses the same "newwebs" gate as -add-block, but the block
                    ' is stored under a prefixed key and its action comes from an optional
                    ' args(3).
                    Case "-add-device-block"
                        '-add-device-block "Block Name"    | default lock
                        '-add-device-block "Block Name" -sign-out
                        '-add-device-block "Block Name" -shut-down
                        If settings.Options.Password <> "" Then
                            If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, ",").Contains("newwebs") Then
                                Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbNewLine)
                                GoTo Skip
                            End If
                        End If
                        Try
                            ' devLock defaults to "lock". An args(3) of -sign-out or -shut-down
                            ' switches it to "logoff" or "shutdown"; any other value keeps the
                            ' default, and so does a missing one, because the inner Catch discards
                            ' the index error.
                            Dim devLock As String = "lock"
                            Try
                                If args(3) = "-sign-out" Then
                                    devLock = "logoff"
                                ElseIf args(3) = "-shut-down" Then
                                    devLock = "shutdown"
                                End If
                            Catch ex As Exception

                            End Try
                            ' A missing args(2) throws into the outer Catch of this case and
                            ' prints the help hint.
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                ' Only the plain key and the prefixed key are checked for an
                                ' existing block; the new block is stored under "Frozen Turkey,"
                                ' followed by the given name.
                                If Not settings.Blocks.ContainsKey(blockName) AndAlso Not settings.Blocks.ContainsKey("Frozen Turkey," & blockName) Then
                                    ' A device block carries its action as its single Apps entry,
                                    ' so -sign-out gives "frozen:logoff". It starts disabled,
                                    ' continuous and with Lock "none" whatever the password
                                    ' settings are, unlike the website block created by
                                    ' -add-block.
                                    Dim newBlock As New Block With
                                {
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
                                    .Apps = {"frozen:" & devLock}.ToList,
                                    .Schedule = New List(Of Schedule),
                                    .CustomUsers = New List(Of String)
                                }
                                    settings.Blocks.Add("Frozen Turkey," & blockName, newBlock)
                                    WriteSettingsToDatabase()
                                    PipeSettingsReloadMessage()
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. This block name is already used." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' The four break commands share one shape: no password gate, and a lookup of
                    ' the exact key only, so a device block must be named with its "Frozen
                    ' Turkey," prefix. If the indexer throws for an unknown name, the Catch prints
                    ' the help hint instead of the invalid-name message.
                    Case "-stop-random-text-break"
                        '-stop-random-text-break "Block Name"
                        Try
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                If settings.Blocks(blockName) IsNot Nothing Then
                                    ' No WriteSettingsToDatabase or pipe message follows the call
                                    ' in these break cases; only ForceSettingsReload runs, and
                                    ' only when secondInstance is True.
                                    StopRandomTextBreak(blockName)
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' Same lookup and reload pattern as the random-text break stop above, with
                    ' StartRandomTextUnblock as the action.
                    Case "-start-random-text-unblock"
                        '-start-random-text-unblock "Block Name"
                        Try
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                If settings.Blocks(blockName) IsNot Nothing Then
                                    StartRandomTextUnblock(blockName)
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' The delay-break pair below follows the same pattern, with StopDelayBreak and
                    ' StartDelayBreak as the actions.
                    Case "-stop-delay-break"
                        '-stop-delay-break "Block Name"
                        Try
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                If settings.Blocks(blockName) IsNot Nothing Then
                                    StopDelayBreak(blockName)
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' Like the other break commands, this one relies on the indexer or the null
                    ' check to reject a bad name before StartDelayBreak is reached.
                    Case "-start-delay-break"
                        '-start-delay-break "Block Name"
                        Try
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                If settings.Blocks(blockName) IsNot Nothing Then
                                    StartDelayBreak(blockName)
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -stop has three helper forms, chosen by a fixed marker in args(2) with the
                    ' block name in args(3), and a user form in which args(2) is itself the block
                    ' name. Only the user form checks the password gate; the helper forms are
                    ' accepted from any caller that passes the marker.
                    Case "-stop"
                        Try
                            ' Timer form: it releases one block whose timed lock has run out.
                            If args(2) = "ServiceHubHelperTimer" Then
                                ' timer is over, unlock method activate
                                Dim blockName As String = args(3)
                                If blockName IsNot Nothing Then
                                    ' The stop is refused while TimedLockOver returns False, which
                                    ' includes blocks whose Timer and Lock are not five-field
                                    ' times at all. If the indexer throws for an unknown name, the
                                    ' outer Catch prints the help hint.
                                    If settings.Blocks(blockName) IsNot Nothing AndAlso Not TimedLockOver(blockName) Then
                                        Console.WriteLine("Error: This block is locked and can't be stopped via command line." & vbNewLine)
                                    ElseIf settings.Blocks(blockName) IsNot Nothing Then
                                        ' The block is disabled only when LockUnblock is "true" or
                                        ' it is a device block; otherwise it stays enabled and
                                        ' only loses its lock and timer below.
                                        If settings.Blocks(blockName).LockUnblock = "true" OrElse blockName = "Frozen Turkey" OrElse blockName.StartsWith("Frozen Turkey,") Then
                                            Dim currentTime As DateTime = DateAndTime.Now
                                            ' StartTime records the stop moment as
                                            ' year,month,day,hour,minute in invariant digits
                                            ' without zero padding, so 9:05 ends in ",9,5". The
                                            ' same five-field layout is parsed by TimedLockOver
                                            ' and by the -start lock checks.
                                            settings.Blocks(blockName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                            ' gets around quickstart download delay while unlocking
                                            settings.Blocks(blockName).Enabled = "false"
                                        End If
                                        ' Lock and Timer are cleared whether or not the block was
                                        ' disabled above, so the timed lock never outlives this
                                        ' call.
                                        settings.Blocks(blockName).Lock = "none"
                                        settings.Blocks(blockName).Timer = ""
                                        ClearTimedAutostartIfPast(blockName)
                                        ' One write and one reload message cover every field
                                        ' changed above; ClearTimedAutostartIfPast runs first so
                                        ' its change is included in the same write.
                                        WriteSettingsToDatabase()
                                        PipeSettingsReloadMessage()
                                        If secondInstance = True Then
                                            ForceSettingsReload()
                                        End If
                                    Else
                                        Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                                    End If
                                Else
                                    Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                                End If
                            ElseIf args(2) = "ServiceHubHelperDelay" Then
                                ' timer delay over, unlock method activate
                                Dim blockName As String = args(3)
                                ' Delay form: it releases one block whose lock delay has finished,
                                ' with the name in args(3).
                                If blockName IsNot Nothing Then
                                    If settings.Blocks(blockName) IsNot Nothing Then
                                        ' The unblock flag is the third comma field after the
                                        ' Lock's first comma: for "x,1,2,true" the fields after
                                        ' the first comma are 1, 2 and true, so the block is
                                        ' disabled. With no comma, IndexOf gives -1 and
                                        ' Substring(0) keeps the whole Lock; too few fields throws
                                        ' into the Catch, which prints the help hint and changes
                                        ' nothing.
                                        If Tools.Split(settings.Blocks(blockName).Lock.Substring(settings.Blocks(blockName).Lock.IndexOf(",") + 1), ",")(2) = "true" Then
                                            Dim currentTime As DateTime = DateAndTime.Now
                                            settings.Blocks(blockName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                            ' gets around quickstart download delay while unlocking
                                            settings.Blocks(blockName).Enabled = "false"
                                        End If
                                        ' Unlike the timer form, this path doesn't consult
                                        ' TimedLockOver. StopDelayLock runs whatever the flag
                                        ' said, then the autostart cleanup, before the single
                                        ' write and reload message.
                                        StopDelayLock(blockName)
                                        ClearTimedAutostartIfPast(blockName)
                                        WriteSettingsToDatabase()
                                        PipeSettingsReloadMessage()
                                        If secondInstance = True Then
                                            ForceSettingsReload()
                                        End If
                                    Else
                                        Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                                    End If
                                Else
                                    Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                                End If
                            ElseIf args(2) = "ServiceHubHelperRestarted" Then
                                ' unlock after a restart is done
                                For Each pair As KeyValuePair(Of String, Block) In settings.Blocks
                                    ' Restart form: every block whose Lock is exactly "restart" is
                                    ' released in one pass. Only properties of the Block objects
                                    ' change, not the collection itself, so the For Each
                                    ' enumeration stays valid.
                                    If pair.Value.Lock = "restart" Then
                                        ' RestartUnblock decides between disabling the block and
                                        ' only dropping its lock, just as LockUnblock does for the
                                        ' timer form.
                                        If pair.Value.RestartUnblock = "true" Then
                                            Dim currentTime As DateTime = DateAndTime.Now
                                            pair.Value.StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                            ' gets around quickstart download delay while unlocking
                                            pair.Value.Enabled = "false"
                                        End If
                                        pair.Value.Lock = "none"
                                        pair.Value.Timer = ""
                                        ClearTimedAutostartIfPast(pair.Key)
                                    End If
                                Next
                                ' The write and reload message happen even when no block had a
                                ' restart lock.
                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()
                                If secondInstance = True Then
                                    ForceSettingsReload()
                                End If
                            ElseIf settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, ",").Contains("newwebs")) Then
                                ' The user form runs only when no password is set, or when
                                ' PasswordStrict is neither "true" nor a list containing
                                ' "newwebs"; otherwise the final Else prints the permission error.
                                Dim blockName As String = args(2)
                                If blockName IsNot Nothing Then
                                    ' Name resolution matches -status: the exact key first, then
                                    ' the "Frozen Turkey," key.
                                    Dim validName = Nothing
                                    If settings.Blocks.ContainsKey(blockName) Then
                                        validName = blockName
                                    ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & blockName) Then
                                        validName = "Frozen Turkey," & blockName
                                    End If
                                    If validName IsNot Nothing AndAlso settings.Blocks(validName) IsNot Nothing Then
                                        ' Only enabled blocks can be stopped; a disabled block
                                        ' gets the "Block is not enabled" message and nothing is
                                        ' written.
                                        If settings.Blocks(validName).Enabled = "true" Then
                                            ' Website blocks stop freely when Lock is "none", with
                                            ' the right password when Lock is "password", and
                                            ' never from here under any other lock value.
                                            If validName <> "Frozen Turkey" AndAlso Not validName.StartsWith("Frozen Turkey,") Then
                                                ' is not a device block
                                                If settings.Blocks(validName).Lock = "none" Then
                                                    ' is not locked
                                                    Dim currentTime As DateTime = DateAndTime.Now
                                                    settings.Blocks(validName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                    ' gets around quickstart download delay while unlocking
                                                    settings.Blocks(validName).Enabled = "false"
                                                    ClearTimedAutostartIfPast(validName)
                                                    WriteSettingsToDatabase()
                                                    PipeSettingsReloadMessage()
                                                    If secondInstance = True Then
                                                        ForceSettingsReload()
                                                    End If
                                                ElseIf settings.Blocks(validName).Lock = "password" Then
                                                    ' is locked (password)
                                                    Try
                                                        ' A password stop needs exactly five elements:
                                                        ' args(0), -stop, the name, -password and the
                                                        ' password, for example {exe, "-stop", "Work",
                                                        ' "-password", "pw"}. Any other count gives the
                                                        ' parameter-count error.
                                                        If args.Length = 5 Then
                                                            Dim lockType As String = args(3)
                                                            Dim pw As String = args(4)
                                                            If lockType = "-password" Then
                                                                ' The password is compared as an exact,
                                                                ' case-sensitive string against the block's own
                                                                ' Password field, not the global option password.
                                                                If settings.Blocks(validName).Password = pw Then
                                                                    ' correct password given
                                                                    Dim currentTime As DateTime = DateAndTime.Now
                                                                    settings.Blocks(validName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                                    ' gets around quickstart download delay while unlocking
                                                                    settings.Blocks(validName).Enabled = "false"
                                                                    ClearTimedAutostartIfPast(validName)
                                                                    WriteSettingsToDatabase()
                                                                    PipeSettingsReloadMessage()
                                                                    If secondInstance = True Then
                                                                        ForceSettingsReload()
                                                                    End If
                                                                Else
                                                                    Console.WriteLine("Error: Invalid password provided." & vbNewLine)
                                                                End If
                                                            Else
                                                                Console.WriteLine("Error: Invalid lock parameter." & vbNewLine)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbNewLine)
                                                        End If
                                                    Catch ex As Exception
                                                        Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbNewLine)
                                                    End Try
                                                Else
                                                    Console.WriteLine("Error: This block is locked and can't be stopped via command line." & vbNewLine)
                                                End If
                                            ElseIf settings.Blocks(validName).Lock = "none" AndAlso settings.Blocks(validName).Timer = "" Then
                                                ' the one case a device block can be stopped by the command line
                                                Dim currentTime As DateTime = DateAndTime.Now
                                                ' Both Lock "none" and an empty Timer are required
                                                ' here; a device block with a running timer falls to
                                                ' the Else below even when its Lock is "none".
                                                settings.Blocks(validName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                ' gets around quickstart download delay while unlocking
                                                settings.Blocks(validName).Enabled = "false"
                                                ClearTimedAutostartIfPast(validName)
                                                WriteSettingsToDatabase()
                                                PipeSettingsReloadMessage()
                                                If secondInstance = True Then
                                                    ForceSettingsReload()
                                                End If
                                            Else
                                                ' is locked (password)
                                                If settings.Blocks(validName).Lock = "password" Then
                                                    ' This device-block path mirrors the website one,
                                                    ' including the five-element rule and the exact
                                                    ' match against the block's Password; any other lock
                                                    ' value is refused.
                                                    Try
                                                        If args.Length = 5 Then
                                                            Dim lockType As String = args(3)
                                                            Dim pw As String = args(4)
                                                            If lockType = "-password" Then
                                                                If settings.Blocks(validName).Password = pw Then
                                                                    ' correct password given
                                                                    Dim currentTime As DateTime = DateAndTime.Now
                                                                    settings.Blocks(validName).StartTime = currentTime.Year.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Month.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Day.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Hour.ToString(CultureInfo.InvariantCulture) & "," & currentTime.Minute.ToString(CultureInfo.InvariantCulture)
                                                                    ' gets around quickstart download delay while unlocking
                                                                    settings.Blocks(validName).Enabled = "false"
                                                                    ClearTimedAutostartIfPast(validName)
                                                                    WriteSettingsToDatabase()
                                                                    PipeSettingsReloadMessage()
                                                                    If secondInstance = True Then
                                                                        ForceSettingsReload()
                                                                    End If
                                                                Else
                                                                    Console.WriteLine("Error: Invalid password provided." & vbNewLine)
                                                                End If
                                                            Else
                                                                Console.WriteLine("Error: Invalid lock parameter." & vbNewLine)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbNewLine)
                                                        End If
                                                    Catch ex As Exception
                                                        Console.WriteLine("Error: Invalid number of parameters to unlock password lock." & vbNewLine)
                                                    End Try
                                                Else
                                                    Console.WriteLine("Error: This block is locked and can't be stopped via command line." & vbNewLine)
                                                End If
                                            End If
                                        Else
                                            ' Reached by both website and device blocks whose
                                            ' Enabled is anything other than "true".
                                            Console.WriteLine("Error: Block is not enabled." & vbNewLine)
                                        End If
                                    Else
                                        Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                    End If
                                Else
                                    Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -pause is the only switch that writes settings.Additional.Paused; it has no
                    ' password gate and no block name.
                    Case "-pause"
                        Try
                            ' Pause commands are accepted only with the marker
                            ' "CTMsgHostOrServiceHubHelper" in args(2). An args(3) of "start"
                            ' pauses; any other value resumes, and a missing args(3) throws into
                            ' the Catch.
                            If args(2) = "CTMsgHostOrServiceHubHelper" Then
                                If args(3) = "start" Then
                                    ' When BlockCharity is "true", a start request does nothing
                                    ' and prints no message.
                                    If settings.Options.BlockCharity <> "true" Then
                                        Dim pauseTime As DateTime = DateAndTime.Now.AddMinutes(10)
                                        ' Paused holds a moment ten minutes ahead as
                                        ' year,month,day,hour,minute,second, six fields unlike the
                                        ' five-field lock times. A request at 14:55:30 stores hour
                                        ' 15, minute 5, second 30.
                                        settings.Additional.Paused = pauseTime.Year.ToString() & "," & pauseTime.Month.ToString() & "," & pauseTime.Day.ToString() & "," & pauseTime.Hour.ToString() & "," & pauseTime.Minute.ToString() & "," & pauseTime.Second.ToString()
                                        WriteSettingsToDatabase()
                                        PipeSettingsReloadMessage()
                                        If secondInstance = True Then
                                            ForceSettingsReload()
                                        End If
                                        ShowNotification("Thanks for your donation!", "All blocks are paused for 10 minutes.")
                                    End If
                                Else
                                    ' Resuming replaces the stored time with the text "false" and
                                    ' then notifies the user, whether or not a pause was active.
                                    settings.Additional.Paused = "false"
                                    WriteSettingsToDatabase()
                                    PipeSettingsReloadMessage()
                                    If secondInstance = True Then
                                        ForceSettingsReload()
                                    End If
                                    ShowNotification("Your blocks have resumed!", "Thanks for taking a pause for a cause!")
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -start works on website blocks through QuickStart and on device blocks
                    ' through QuickStartFrozen. The number of elements picks the form: three start
                    ' the block plainly, four require -as-is, and five carry a lock type and its
                    ' value.
                    Case "-start"
                        Try
                            ' A missing args(2) throws into the outer Catch of this case and
                            ' prints the help hint.
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                Dim validName = Nothing
                                Dim allowFrozen As Boolean = False
                                ' A leading backslash is stripped before lookup, so "\Night" looks
                                ' up "Night". It also skips the "newblocks" password gate below
                                ' and lets a four-element -as-is start a continuous device block.
                                If blockName.StartsWith("\") Then
                                    allowFrozen = True
                                    blockName = blockName.Substring(1)
                                End If
                                ' Starting blocks uses its own PasswordStrict entry, "newblocks",
                                ' separate from the "newwebs" entry used for editing and stopping.
                                If Not allowFrozen AndAlso settings.Options.Password <> "" Then
                                    If settings.Options.PasswordStrict = "true" OrElse Tools.Split(settings.Options.PasswordStrict, ",").Contains("newblocks") Then
                                        Console.WriteLine("Error: Permission denied. Starting blocks is password protected." & vbNewLine)
                                        GoTo Skip
                                    End If
                                End If
                                If settings.Blocks.ContainsKey(blockName) Then
                                    validName = blockName
                                ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & blockName) Then
                                    validName = "Frozen Turkey," & blockName
                                End If
                                If validName IsNot Nothing AndAlso settings.Blocks(validName) IsNot Nothing Then
                                    ' Website and app blocks take this branch; anything keyed
                                    ' "Frozen Turkey" or with its prefix goes to the device-block
                                    ' branch further down.
                                    If validName <> "Frozen Turkey" AndAlso Not validName.StartsWith("Frozen Turkey,") Then
                                        ' not a device block
                                        If args.Length = 5 Then
                                            Try
                                                Dim lockType As String = args(3)
                                                Dim lockValue As String = args(4)
                                                ' -lock needs a whole number of minutes; passing
                                                ' Nothing to Integer.TryParse only tests whether the
                                                ' text parses.
                                                If lockType = "-lock" AndAlso Integer.TryParse(lockValue, Nothing) Then
                                                    ' A Lock with five comma fields holds a timed end. A
                                                    ' new lock is accepted only if it ends later or the
                                                    ' block is off: with 20 minutes left, -lock 30 ends
                                                    ' later and is applied, while -lock 10 is refused.
                                                    If settings.Blocks(validName).Lock.Split(",").Length = 5 Then
                                                        ' lock has been set for specified amount of time
                                                        Dim newLockEnd As DateTime = DateAndTime.Now.AddMinutes(Double.Parse(lockValue))
                                                        Dim lockSplit() As String = Tools.Split(settings.Blocks(validName).Lock, ",")
                                                        ' Seconds are set to zero to match the minute
                                                        ' precision of the stored fields; Integer.Parse
                                                        ' throws on a non-numeric field, which the Catch
                                                        ' reports as invalid lock parameters.
                                                        Dim currentLockEnd As New DateTime(Integer.Parse(lockSplit(0)), Integer.Parse(lockSplit(1)), Integer.Parse(lockSplit(2)), Integer.Parse(lockSplit(3)), Integer.Parse(lockSplit(4)), 0, 0)
                                                        If newLockEnd > currentLockEnd OrElse settings.Blocks(validName).Enabled = "false" Then
                                                            ' QuickStart receives the minutes as text. The other
                                                            ' calls in this method pass "-1" for -as-is and "0"
                                                            ' for a plain start, and the mode string selects
                                                            ' plain, random-text or password handling.
                                                            QuickStart("command", validName, lockValue, Nothing)
                                                            PipeSettingsReloadMessage()
                                                            If secondInstance = True Then
                                                                ForceSettingsReload()
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: Lock duration must be longer than currently set." & vbNewLine)
                                                        End If
                                                    ElseIf settings.Blocks(validName).Enabled = "false" OrElse settings.Blocks(validName).Lock = "none" Then
                                                        ' not locked
                                                        QuickStart("command", validName, lockValue, Nothing)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance = True Then
                                                            ForceSettingsReload()
                                                        End If
                                                    Else
                                                        ' already locked
                                                        Console.WriteLine("Error: A lock is already set for this block." & vbNewLine)
                                                    End If
                                                ElseIf lockType = "-random-text" Then
                                                    ' -random-text takes a length from 1 to 5000
                                                    ' inclusive; the first TryParse only checks that the
                                                    ' text is a number, the second fills newCharLength.
                                                    If Integer.TryParse(lockValue, Nothing) Then
                                                        Dim newCharLength As Integer = 0
                                                        Integer.TryParse(lockValue, newCharLength)
                                                        If settings.Blocks(validName).Enabled = "false" OrElse settings.Blocks(validName).Lock = "none" Then
                                                            ' A length of 0, a negative number or anything above
                                                            ' 5000 is refused here before QuickStart is called.
                                                            If 0 < newCharLength AndAlso newCharLength <= 5000 Then
                                                                QuickStart("command-random", validName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance = True Then
                                                                    ForceSettingsReload()
                                                                End If
                                                            Else
                                                                Console.WriteLine("Error: The new random text length needs to be a number between 1 and 5000." & vbNewLine)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: A lock is already set for this block." & vbNewLine)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                    End If
                                                ElseIf lockType = "-password" Then
                                                    ' Password locks need a ProStatus other than "free"
                                                    ' and "trialed"; And evaluates both comparisons,
                                                    ' which only read settings.
                                                    If settings.Additional.ProStatus <> "free" And settings.Additional.ProStatus <> "trialed" Then
                                                        If settings.Blocks(validName).Enabled = "false" OrElse settings.Blocks(validName).Lock = "none" Then
                                                            ' The password may not contain a backslash, a double
                                                            ' quote or a single quote; spaces can't arrive
                                                            ' either, because the shell splits arguments on them
                                                            ' unless they are quoted.
                                                            If Not lockValue.Contains("\") AndAlso Not lockValue.Contains(Chr(34)) AndAlso Not lockValue.Contains("'") Then
                                                                QuickStart("command-password", validName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance = True Then
                                                                    ForceSettingsReload()
                                                                End If
                                                            Else
                                                                Console.WriteLine("Error: Your password can not contain \, ', or " & Chr(34) & "." & vbNewLine)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: A lock is already set for this block." & vbNewLine)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: The password lock requires Blocker Pro." & vbNewLine)
                                                    End If
                                                ElseIf lockType = "-as-is" Then
                                                    ' -as-is with a value passes a five-field end time
                                                    ' through unchanged, with "-1" as the minutes; only
                                                    ' the field count is checked here, not whether the
                                                    ' fields are numbers.
                                                    If lockValue.Split(",").Length = 5 Then 'smt like 2018,12,22,23,48
                                                        QuickStart("command", validName, "-1", lockValue)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance = True Then
                                                            ForceSettingsReload()
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                    End If
                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                End If
                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                            End Try
                                        ElseIf args.Length = 4 Then
                                            Try
                                                ' Four elements allow only -as-is with no value, and
                                                ' this website-block path doesn't check whether the
                                                ' block is already running or locked.
                                                If args(3) = "-as-is" Then
                                                    QuickStart("command", validName, "-1", Nothing)
                                                    PipeSettingsReloadMessage()
                                                    If secondInstance = True Then
                                                        ForceSettingsReload()
                                                    End If
                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                End If
                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                            End Try
                                        ElseIf args.Length = 3 Then
                                            ' With just the name, a website block starts with "0"
                                            ' minutes only if it is currently off; an enabled
                                            ' block is reported as already started.
                                            If settings.Blocks(validName).Enabled = "false" Then
                                                QuickStart("command", validName, "0", Nothing)
                                                PipeSettingsReloadMessage()
                                                If secondInstance = True Then
                                                    ForceSettingsReload()
                                                End If
                                            Else
                                                Console.WriteLine("Error: This block is already started." & vbNewLine)
                                            End If
                                        Else
                                            ' Any element count other than three, four or five
                                            ' lands here.
                                            Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                        End If
                                    Else
                                        ' is a device block
                                        If args.Length = 5 Then
                                            Try
                                                Dim lockType As String = args(3)
                                                Dim lockValue As String = args(4)
                                                ' A lock of zero minutes starts a scheduled device block as it is.
                                                If lockType = "-lock" AndAlso (Integer.Parse(lockValue) <> 0 OrElse settings.Blocks(validName).Type = "scheduled") Then
                                                    ' Device blocks keep their timed end in Timer rather
                                                    ' than Lock, and the same five-field comparison
                                                    ' decides whether a new -lock may replace it.
                                                    ' Integer.Parse above throws on non-numeric text
                                                    ' into the invalid-parameters Catch, and a value of
                                                    ' 0 on a continuous block falls through to the final
                                                    ' Else.
                                                    If settings.Blocks(validName).Timer.Split(",").Length = 5 Then
                                                        ' lock has been set for specified amount of time
                                                        Dim newLockEnd As DateTime = DateAndTime.Now.AddMinutes(Double.Parse(lockValue))
                                                        Dim lockSplit() As String = Tools.Split(settings.Blocks(validName).Timer, ",")
                                                        Dim currentLockEnd As New DateTime(Integer.Parse(lockSplit(0)), Integer.Parse(lockSplit(1)), Integer.Parse(lockSplit(2)), Integer.Parse(lockSplit(3)), Integer.Parse(lockSplit(4)), 0, 0)
                                                        If newLockEnd > currentLockEnd OrElse settings.Blocks(validName).Enabled = "false" Then
                                                            ' An extension of an existing timer and a fresh
                                                            ' start both call QuickStartFrozen the same way; the
                                                            ' comparison above only decides whether the call is
                                                            ' allowed.
                                                            QuickStartFrozen("command", validName, lockValue, Nothing)
                                                            PipeSettingsReloadMessage()
                                                            If secondInstance = True Then
                                                                ForceSettingsReload()
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: Lock duration must be longer than currently set." & vbNewLine)
                                                        End If
                                                    ElseIf settings.Blocks(validName).Enabled = "false" OrElse
                                                            (settings.Blocks(validName).Type = "continuous" AndAlso settings.Blocks(validName).Timer = "") OrElse
                                                            (settings.Blocks(validName).Type = "scheduled" AndAlso settings.Blocks(validName).Lock = "none") Then
                                                        ' not locked
                                                        QuickStartFrozen("command", validName, lockValue, Nothing)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance = True Then
                                                            ForceSettingsReload()
                                                        End If
                                                    Else
                                                        ' already locked
                                                        Console.WriteLine("Error: A lock is already set for this block." & vbNewLine)
                                                    End If
                                                ElseIf lockType = "-random-text" Then
                                                    If Integer.TryParse(lockValue, Nothing) Then
                                                        Dim newCharLength As Integer = 0
                                                        Integer.TryParse(lockValue, newCharLength)
                                                        ' Random-text and password locks on device blocks
                                                        ' require the scheduled type plus a block that is
                                                        ' off or unlocked; a continuous device block always
                                                        ' gets the already-started message.
                                                        If settings.Blocks(validName).Type = "scheduled" AndAlso (settings.Blocks(validName).Enabled = "false" OrElse settings.Blocks(validName).Lock = "none") Then
                                                            If 0 < newCharLength AndAlso newCharLength <= 5000 Then
                                                                QuickStartFrozen("command-random", validName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance = True Then
                                                                    ForceSettingsReload()
                                                                End If
                                                            Else
                                                                Console.WriteLine("Error: The new random text length needs to be a number between 1 and 5000." & vbNewLine)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: This block is already started or can't be locked with this lock." & vbNewLine)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                    End If
                                                ElseIf lockType = "-password" Then
                                                    ' Same Pro check and character rule as for website
                                                    ' blocks, with QuickStartFrozen in place of
                                                    ' QuickStart.
                                                    If settings.Additional.ProStatus <> "free" And settings.Additional.ProStatus <> "trialed" Then
                                                        If settings.Blocks(validName).Type = "scheduled" AndAlso (settings.Blocks(validName).Enabled = "false" OrElse settings.Blocks(validName).Lock = "none") Then
                                                            If Not lockValue.Contains("\") AndAlso Not lockValue.Contains(Chr(34)) AndAlso Not lockValue.Contains("'") Then
                                                                QuickStartFrozen("command-password", validName, lockValue, Nothing)
                                                                PipeSettingsReloadMessage()
                                                                If secondInstance = True Then
                                                                    ForceSettingsReload()
                                                                End If
                                                            Else
                                                                Console.WriteLine("Error: Your password can not contain \, ', or " & Chr(34) & "." & vbNewLine)
                                                            End If
                                                        Else
                                                            Console.WriteLine("Error: This block is already started or can't be locked with this lock." & vbNewLine)
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: The password lock requires Blocker Pro." & vbNewLine)
                                                    End If
                                                ElseIf lockType = "-as-is" Then
                                                    If lockValue.Split(",").Length = 5 Then 'smt like 2018,12,22,23,48
                                                        ' As with website blocks, the five-field value is
                                                        ' passed through with "-1" as the minutes and only
                                                        ' the field count checked.
                                                        QuickStartFrozen("command", validName, "-1", lockValue)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance = True Then
                                                            ForceSettingsReload()
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                    End If
                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                End If
                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                            End Try
                                        ElseIf args.Length = 4 Then
                                            Try
                                                If args(3) = "-as-is" Then
                                                    ' A four-element -as-is on a device block needs the
                                                    ' block to be off and either scheduled or named with
                                                    ' the leading backslash.
                                                    If settings.Blocks(validName).Enabled = "false" AndAlso (settings.Blocks(validName).Type = "scheduled" OrElse allowFrozen) Then
                                                        QuickStartFrozen("command", validName, "-1", Nothing)
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance = True Then
                                                            ForceSettingsReload()
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: This block is already started or can't be started without a lock." & vbNewLine)
                                                    End If
                                                Else
                                                    Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                                End If
                                            Catch ex As Exception
                                                Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                            End Try
                                        ElseIf args.Length = 3 Then
                                            ' A plain start of a device block works only for a
                                            ' scheduled block that is off; a continuous device
                                            ' block needs a lock duration or the backslash form
                                            ' with -as-is.
                                            If settings.Blocks(validName).Enabled = "false" AndAlso settings.Blocks(validName).Type = "scheduled" Then
                                                QuickStartFrozen("command", validName, "0", Nothing)
                                                PipeSettingsReloadMessage()
                                                If secondInstance = True Then
                                                    ForceSettingsReload()
                                                End If
                                            Else
                                                Console.WriteLine("Error: This block is already started or can't be started without a lock." & vbNewLine)
                                            End If
                                        Else
                                            ' Any element count other than three, four or five
                                            ' lands here, as for website blocks.
                                            Console.WriteLine("Error: Lock parameters are invalid." & vbNewLine)
                                        End If
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -toggle has no password gate of its own; it re-enters this method as -start
                    ' or -stop, whose gates and checks then apply.
                    Case "-toggle"
                        Try
                            ' A missing args(2) throws into the Catch and prints the help hint.
                            Dim blockName As String = args(2)
                            If blockName IsNot Nothing Then
                                Dim validName = Nothing
                                If settings.Blocks.ContainsKey(blockName) Then
                                    validName = blockName
                                ElseIf settings.Blocks.ContainsKey("Frozen Turkey," & blockName) Then
                                    validName = "Frozen Turkey," & blockName
                                End If
                                If validName IsNot Nothing Then
                                    If settings.Blocks(validName).Enabled = "true" Then
                                        ' The original blockName is passed rather than the
                                        ' resolved key, so the nested call repeats the same
                                        ' two-step lookup and reaches the same block.
                                        HandleCommandLineArguments({"", "-stop", blockName}, secondInstance)
                                    Else
                                        HandleCommandLineArguments({"", "-start", blockName}, secondInstance)
                                    End If
                                    ' Return leaves at once so the Skip section doesn't run a
                                    ' second time after the nested call has already sent Enter,
                                    ' freed the console and, in a process started just for this
                                    ' switch, ended it.
                                    Return
                                Else
                                    Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                End If
                            Else
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End If
                        Catch ex As Exception
                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                        End Try
                    ' -add takes the name in args(2), -web or -exception in args(3) and the link
                    ' in args(4); a missing element throws into one of the Catch blocks and prints
                    ' the help hint.
                    Case "-add"
                        ' -add "Block Name" -web "URL"
                        ' -add "Block Name" -exception "URL"
                        If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, ",").Contains("newwebs")) Then
                            ' Web and exception entries can go only to website blocks under their
                            ' exact key, behind the same "newwebs" gate used by the user form of
                            ' -stop.
                            Try
                                Dim blockName As String = args(2)
                                If blockName IsNot Nothing AndAlso blockName <> "Frozen Turkey" AndAlso Not blockName.StartsWith("Frozen Turkey,") Then
                                    If settings.Blocks(blockName) IsNot Nothing Then
                                        Try
                                            Dim linkType As String = args(3)
                                            Dim link As String = args(4)
                                            If link.StartsWith("https://") OrElse link.StartsWith("http://") OrElse link.StartsWith("ftp://") Then
                                                ' there is a header => replace header
                                                If link.Contains("://") Then
                                                    link = link.Substring(link.IndexOf("://") + 3)
                                                End If
                                                'has www  => remove it
                                                If link.StartsWith("www.") Then
                                                    link = link.Substring(4)
                                                End If

                                            End If
                                            If linkType = "-web" Then
                                                ' Empty links and exact duplicates are refused; web
                                                ' entries can be added even while the block is
                                                ' locked, since adding a site only makes the block
                                                ' stricter.
                                                If link <> "" AndAlso Not settings.Blocks(blockName).Web.Contains(link) Then
                                                    settings.Blocks(blockName).Web.Add(link)
                                                    WriteSettingsToDatabase()
                                                    PipeSettingsReloadMessage()
                                                    If secondInstance = True Then
                                                        ForceSettingsReload()
                                                    End If
                                                Else
                                                    Console.WriteLine("Error: This website is invalid or was already added." & vbNewLine)
                                                End If
                                            ElseIf linkType = "-exception" Then
                                                ' Exceptions, unlike web entries, need the block to
                                                ' be off or to have Lock "none".
                                                If settings.Blocks(blockName).Enabled = "false" OrElse settings.Blocks(blockName).Lock = "none" Then
                                                    ' not locked
                                                    If link <> "" AndAlso Not settings.Blocks(blockName).Exceptions.Contains(link) Then
                                                        settings.Blocks(blockName).Exceptions.Add(link)
                                                        WriteSettingsToDatabase()
                                                        PipeSettingsReloadMessage()
                                                        If secondInstance = True Then
                                                            ForceSettingsReload()
                                                        End If
                                                    Else
                                                        Console.WriteLine("Error: This exception is invalid or was already added." & vbNewLine)
                                                    End If
                                                Else
                                                    ' is locked
                                                    Console.WriteLine("Error: This block is locked and exceptions can't be added." & vbNewLine)
                                                End If
                                            Else
                                                Console.WriteLine("Error: Invalid block tab." & vbNewLine)
                                            End If
                                        Catch ex As Exception
                                            Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                                        End Try
                                    Else
                                        Console.WriteLine("Error: Invalid block name. Note that block names are case-sensitive." & vbNewLine)
                                    End If
                                Else
                                    Console.WriteLine("Error: Invalid block name. Can not add websites to a device block." & vbNewLine)
                                End If
                            Catch ex As Exception
                                Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                            End Try
                        Else
                            Console.WriteLine("Error: Permission denied. Editing blocks is password protected." & vbNewLine)
                        End If
                    ' -help keeps the default flags, so a process started only to print help still
                    ' exits and sends Enter afterwards.
                    Case "-help"
                        '------------------------------------------------------------
                        ' Print help info
                        '------------------------------------------------------------
                        Dim uiPrefix As String = Chr(&H1B) & "[1;32m"
                        Dim uiSuffix As String = Chr(&H1B) & "[0m"
                        ' The "0.0#" format gives one or two decimals with the invariant period
                        ' separator: 2 prints "2.0", 2.5 prints "2.5" and 2.567 rounds to "2.57".
                        Console.WriteLine("ZenriDex Blocker [Version " & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & "]" & vbNewLine &
                                      "Copyright (c) 2026. ZenriDex Software Inc." & vbNewLine)

                        Console.WriteLine("ZenriDex Blocker.exe ..." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -start " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        ' The help text restates the rules enforced in the cases above; changing a
                        ' case's checks means updating its lines here as well.
                        Console.WriteLine("  Starts the specified block with no lock. Website & App blocks will be" & vbNewLine &
                                      "  blocked at all times. Device blocks will be enabled if scheduled. To start a" & vbNewLine &
                                      "  device block immediately, use the -lock parameter as well." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -start " & Chr(34) & "Block Name" & Chr(34) & " -as-is" & uiSuffix)
                        Console.WriteLine("  Starts the specified block with all previously configured settings, including" & vbNewLine &
                                      "  block type and lock." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -start " & Chr(34) & "Block Name" & Chr(34) & " -lock X" & uiSuffix)
                        Console.WriteLine("  Starts and locks the specified block for X number of minutes" & vbNewLine &
                                      "  (X must be >= minutes left). If the name of a device block is given, X is" & vbNewLine &
                                      "  the duration of the block in minutes." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -start " & Chr(34) & "Block Name" & Chr(34) & " -password X" & uiSuffix)
                        Console.WriteLine("  Starts and locks the specified block with X as the password. Spaces and" & vbNewLine &
                                      "  quotes can't be used when setting a password via the command line. Only" & vbNewLine &
                                      "  scheduled device blocks can be locked using a password." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -start " & Chr(34) & "Block Name" & Chr(34) & " -random-text X" & uiSuffix)
                        Console.WriteLine("  Starts and locks the specified block with X number of random characters" & vbNewLine &
                                      "  (words). Only scheduled device blocks can be locked using random text." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -stop " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Stops the specified block if unlocked. Device blocks will be disabled if" & vbNewLine &
                                      "  scheduled." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -stop " & Chr(34) & "Block Name" & Chr(34) & " -password X" & uiSuffix)
                        Console.WriteLine("  Stops the specified block if locked with X as the block password." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -toggle " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Starts or stops the specified block as if -start and -stop were used." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -status " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Displays if the specified block is enabled or disabled." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -list-blocks" & uiSuffix)
                        Console.WriteLine("  Displays a list of all blocks." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -add-block " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Creates a new website & app block with the specified name." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -add " & Chr(34) & "Block Name" & Chr(34) & " -web " & Chr(34) & "URL" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Adds a URL to the website tab of the specified (non-device) block. The block" & vbNewLine &
                                      "  must already exist." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -add " & Chr(34) & "Block Name" & Chr(34) & " -exception " & Chr(34) & "URL" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Adds a URL to the exception tab of the specified (non-device) block if" & vbNewLine &
                                      "  unlocked. The block must already exist." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -add-device-block " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Creates a new device block (lock screen) with the specified name." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -add-device-block " & Chr(34) & "Block Name" & Chr(34) & " -sign-out" & uiSuffix)
                        Console.WriteLine("  Creates a new device block (sign out) with the specified name." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -add-device-block " & Chr(34) & "Block Name" & Chr(34) & " -shut-down" & uiSuffix)
                        Console.WriteLine("  Creates a new device block (shut down) with the specified name." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -start-delay-break " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Starts the countdown for delay break (if set) for the specified block." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -stop-delay-break " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Stops a delay break (if started) for the specified block." & vbNewLine)

                        Console.WriteLine(uiPrefix & "  -stop-random-text-break " & Chr(34) & "Block Name" & Chr(34) & uiSuffix)
                        Console.WriteLine("  Stops a random text break (if started) for the specified block." & vbNewLine)

                    ' Covers both unknown switches and valid switches with no case of their own.
                    Case Else
                        Console.WriteLine("Print available command line arguments using -help" & vbNewLine)
                End Select

Skip:

                ' SendWait presses Enter into the foreground window, which gives the shell a fresh
                ' prompt after this output; any failure is ignored so the exit logic still runs.
                If pressEnter Then
                    Try
                        SendKeys.SendWait("{ENTER}")
                    Catch ex As Exception

                    End Try
                End If
                ' FreeConsole releases the parent console on every path that reaches Skip, before
                ' any exit or window opening.
                FreeConsole()

                If endProcess = True Then
                    ' DisposeOpenObjects runs before End because End stops execution abruptly
                    ' without calling Dispose on open objects.
                    DisposeOpenObjects()
                    End
                End If

            Else
                ' With no switches the window is shown; a running instance that receives an empty
                ' argument list also reopens everything.
                showApp = True
                If secondInstance = True Then
                    reopenEverything = True
                End If
            End If
            ' appAllowedToShow is set True right before OpenWindow; a process that ended above
            ' never reaches this point.
            If showApp Then
                appAllowedToShow = True
                OpenWindow(reopenEverything)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' True when the block's timed lock (its lock or, for device blocks, its timer, both
    ''' "year,month,day,hour,minute") is over: the helper's stop after a timer asks this.
    ''' </summary>
    Private Function TimedLockOver(blockName As String) As Boolean
        ' Timer is used when it has five comma fields, otherwise Lock is parsed, so a Lock such as
        ' "none" or "restart" yields one field and counts as not over. CInt throws on a
        ' non-numeric field, and that exception goes to the caller.
        Dim lockEnd As String() = Tools.Split(If(settings.Blocks(blockName).Timer.Split(",").Length = 5, settings.Blocks(blockName).Timer, settings.Blocks(blockName).Lock), ",")
        ' Seconds are zero, so a lock ending at hour 14 minute 30 counts as over from 14:30:00
        ' onward, the start of that minute.
        Return lockEnd.Length = 5 AndAlso New DateTime(CInt(lockEnd(0)), CInt(lockEnd(1)), CInt(lockEnd(2)), CInt(lockEnd(3)), CInt(lockEnd(4)), 0) <= Now
    End Function

End Class
