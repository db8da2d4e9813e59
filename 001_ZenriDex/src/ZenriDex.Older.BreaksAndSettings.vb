Imports System.Data.SQLite
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.IO.Compression
Imports System.IO.Pipes
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text
Imports System.Threading
Imports SHDocVw
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Newtonsoft.Json

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Autostart uses the form "time,year,month,day,hour,minute". Once that moment is reached it is
    ''' replaced with "none". Only the in-memory settings change: the caller must persist them and
    ''' notify the services. A field that fails to parse stays 0, and New DateTime rejects a zero
    ''' month or day by raising ArgumentOutOfRangeException to the caller.
    ''' </summary>
    Sub ClearTimedAutostartIfPast(blockId As String)

        If settings.Blocks(blockId).Autostart.StartsWith("time,") Then

            ' Everything after the first comma is split, so autostartFields(0) is the year and autostartFields(4) the
            ' minute; fewer than five fields raises IndexOutOfRangeException.
            Dim autostartFields() = Split(settings.Blocks(blockId).Autostart.Substring(settings.Blocks(blockId).Autostart.IndexOf(",") + 1), ",")
            Dim vYear As String = autostartFields(0)
            Dim vMonth As String = autostartFields(1)
            Dim vDay As String = autostartFields(2)
            Dim vHour As String = autostartFields(3)
            Dim vMinute As String = autostartFields(4)

            Dim iYear As Integer = 0
            Dim iMonth As Integer = 0
            Dim iDay As Integer = 0
            Dim iHour As Integer = 0
            Dim iMinute As Integer = 0
            Integer.TryParse(vYear, iYear)
            Integer.TryParse(vMonth, iMonth)
            Integer.TryParse(vDay, iDay)
            Integer.TryParse(vHour, iHour)
            Integer.TryParse(vMinute, iMinute)

            ' Seconds are fixed at zero and the check is inclusive, so a time set for the current
            ' minute counts as past as soon as that minute begins.
            If (New DateTime(iYear, iMonth, iDay, iHour, iMinute, 0, 0) <= Now) Then
                settings.Blocks(blockId).Autostart = "none"
            End If

        End If

    End Sub

    ''' <summary>
    ''' For a "delay," lock, the first three fields (start, unit, length) are kept, and the state
    ''' and six time fields are reset to "unlocked,0,0,0,0,0,0". Any other lock kind becomes "none".
    ''' Timer is cleared either way. Nothing is written to the database here, and any exception,
    ''' such as an unknown blockId, is swallowed, leaving the block as it was.
    ''' </summary>
    Sub StopDelayLock(blockId As String)

        Try
            If settings.Blocks(blockId).Lock.StartsWith("delay,") Then

                ' lockFields(0..2) are start, unit and length; whatever state and time fields followed
                ' them are dropped and rebuilt below.
                Dim lockFields() = Split(settings.Blocks(blockId).Lock.Substring(settings.Blocks(blockId).Lock.IndexOf(",") + 1), ",")
                Dim start As String = lockFields(0)
                Dim unit As String = lockFields(1)
                Dim length As String = lockFields(2)

                ' Produces eleven fields, e.g. "delay,5,m,30,unlocked,0,0,0,0,0,0" for a lock
                ' whose start, unit and length were 5, m and 30.
                Dim delayLockString As String = "delay," & start & "," & unit & "," & length & ",unlocked,0,0,0,0,0,0"

                settings.Blocks(blockId).Lock = delayLockString
                settings.Blocks(blockId).Timer = ""
            Else
                settings.Blocks(blockId).Lock = "none"
                settings.Blocks(blockId).Timer = ""
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Ends a random-text break. A continuous block has one Break string; a scheduled block uses
    ''' the Break of the first schedule entry whose window contains now. The mode field becomes
    ''' "none" and the six end-time fields become zeros. Start, length, case and the three reverse
    ''' fields are kept. Each change is saved and broadcast at once. Any parse error is swallowed.
    ''' </summary>
    Sub StopRandomTextBreak(blockId As String)

        Try
            If settings.Blocks(blockId).Type = "continuous" Then

                'handle continuous block

                If settings.Blocks(blockId).Break.StartsWith("randomText,") Then
                    ' After "randomText," the layout is start, length, case, mode, six end-time
                    ' fields (indices 4 to 9), then reverse length, interval and units (10 to 12);
                    ' the split stops at 13 pieces.
                    Dim breakFields() = settings.Blocks(blockId).Break.Substring((settings.Blocks(blockId).Break.IndexOf(",") + 1)).Split(",", 13)
                    Dim start As String = breakFields(0)
                    Dim tlength As String = breakFields(1)
                    Dim tcase As String = breakFields(2)
                    Dim tmode As String = breakFields(3)

                    ' Indices 4 to 9 are not read because the rebuilt string overwrites them with
                    ' zeros.
                    Dim reverseLength As String = breakFields(10)
                    Dim reverseInterval As String = breakFields(11)
                    Dim reverseUnits As String = breakFields(12)

                    Dim breakString As String = "randomText," & start & "," & tlength & "," & tcase & ",none,0,0,0,0,0,0," & reverseLength & "," & reverseInterval & "," & reverseUnits
                    settings.Blocks(blockId).Break = breakString

                    ' The write comes before the pipe message, so the service and helper reload
                    ' the updated row rather than the old one.
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()

                End If

            Else

                'handle scheduled block

                For Each sched In settings.Blocks(blockId).Schedule
                    ' StartTime and EndTime are "day,hour,minute" strings; the day is compared
                    ' with Now.DayOfWeek, where Sunday is 0.
                    Dim schedStart = Split(sched.StartTime, ",")
                    Dim schedEnd = Split(sched.EndTime, ",")

                    If Integer.Parse(schedStart(0)) = Now.DayOfWeek Then

                        ' Only the end hour and minute are read; the end is built on today's date,
                        ' and only the midnight case below moves it to the next day.
                        Dim schedHour As Integer = Integer.Parse(schedEnd(1))
                        Dim schedMinute As Integer = Integer.Parse(schedEnd(2))

                        Dim schedStartTime As Date = New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(schedStart(1)), Integer.Parse(schedStart(2)), 0, 0)
                        Dim schedEnds As Date = New Date(Now.Year, Now.Month, Now.Day, schedHour, schedMinute, 0, 0)

                        ' An end of 0:00 means midnight at the close of the day. For example, a
                        ' 22:00 to 0:00 entry gets the window from 22:00 today to 0:00 tomorrow;
                        ' without the extra day its end would come before its start and it would
                        ' never match.
                        If (schedHour = 0 AndAlso schedMinute = 0) Then
                            schedEnds = schedEnds.AddDays(1)
                        End If

                        ' The window is half-open: at exactly the end minute the entry no longer
                        ' matches.
                        If (schedStartTime <= Now AndAlso Now < schedEnds) Then

                            If sched.Break.StartsWith("randomText,") Then
                                Dim breakFields() = sched.Break.Substring((sched.Break.IndexOf(",") + 1)).Split(",", 13)
                                Dim start As String = breakFields(0)
                                Dim tlength As String = breakFields(1)
                                Dim tcase As String = breakFields(2)
                                Dim tmode As String = breakFields(3)

                                Dim reverseLength As String = breakFields(10)
                                Dim reverseInterval As String = breakFields(11)
                                Dim reverseUnits As String = breakFields(12)

                                Dim breakString As String = "randomText," & start & "," & tlength & "," & tcase & ",none,0,0,0,0,0,0," & reverseLength & "," & reverseInterval & "," & reverseUnits
                                sched.Break = breakString

                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()

                                ' Only the first active entry with a random-text break is changed;
                                ' active entries with another break type let the loop go on.
                                Exit For
                            End If

                        End If

                    End If
                Next

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starts a random-text break. The second field is parsed and used as the break length in
    ''' minutes. The mode becomes "break", and the end-time fields are set to now plus that length.
    ''' The start, case and reverse fields are copied through. A scheduled block is handled in the
    ''' same way for its first active entry with a random-text break. The change is saved and
    ''' broadcast; errors are swallowed.
    ''' </summary>
    Sub StartRandomTextUnblock(blockId As String)

        Try
            If settings.Blocks(blockId).Type = "continuous" Then

                'handle continuous block

                If settings.Blocks(blockId).Break.StartsWith("randomText,") Then
                    Dim breakFields() = settings.Blocks(blockId).Break.Substring((settings.Blocks(blockId).Break.IndexOf(",") + 1)).Split(",", 13)
                    Dim vStart As String = breakFields(0)
                    Dim vTextLength As String = breakFields(1)
                    Dim vTextCase As String = breakFields(2)
                    Dim vMode As String = breakFields(3)

                    Dim vReverseLength As String = breakFields(10)
                    Dim vReverseInterval As String = breakFields(11)
                    Dim vReverseUnits As String = breakFields(12)
                    Dim dLength As Integer = 0
                    ' A length that fails to parse stays 0, so the break gets an end time equal to
                    ' now.
                    Integer.TryParse(vTextLength, dLength)

                    ' Example: a length of "10" started at 14:05:30 gives an end time of 14:15:30
                    ' on the same date.
                    Dim tEnd As Date = Now.AddMinutes(dLength)
                    ' Six unpadded fields (year, month, day, hour, minute, second) fill indices 4
                    ' to 9 of the break layout.
                    Dim tEndString As String = tEnd.Year.ToString() & "," & tEnd.Month.ToString() & "," & tEnd.Day.ToString() & "," & tEnd.Hour.ToString() & "," & tEnd.Minute.ToString() & "," & tEnd.Second.ToString()
                    Dim breakString As String = "randomText," & vStart & "," & vTextLength & "," & vTextCase & ",break," & tEndString & "," & vReverseLength & "," & vReverseInterval & "," & vReverseUnits
                    settings.Blocks(blockId).Break = breakString

                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()

                End If

            Else

                'handle scheduled block

                For Each sched In settings.Blocks(blockId).Schedule
                    Dim schedStart = Split(sched.StartTime, ",")
                    Dim schedEnd = Split(sched.EndTime, ",")

                    ' Day match, midnight rule and half-open window are the same as in
                    ' StopRandomTextBreak.
                    If Integer.Parse(schedStart(0)) = Now.DayOfWeek Then

                        Dim schedHour As Integer = Integer.Parse(schedEnd(1))
                        Dim schedMinute As Integer = Integer.Parse(schedEnd(2))

                        Dim schedStartTime As Date = New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(schedStart(1)), Integer.Parse(schedStart(2)), 0, 0)
                        Dim schedEnds As Date = New Date(Now.Year, Now.Month, Now.Day, schedHour, schedMinute, 0, 0)

                        If (schedHour = 0 AndAlso schedMinute = 0) Then
                            schedEnds = schedEnds.AddDays(1)
                        End If

                        If (schedStartTime <= Now AndAlso Now < schedEnds) Then

                            If sched.Break.StartsWith("randomText,") Then
                                Dim breakFields() = sched.Break.Substring((sched.Break.IndexOf(",") + 1)).Split(",", 13)
                                Dim vStart As String = breakFields(0)
                                Dim vTextLength As String = breakFields(1)
                                Dim vTextCase As String = breakFields(2)
                                Dim vMode As String = breakFields(3)

                                Dim vReverseLength As String = breakFields(10)
                                Dim vReverseInterval As String = breakFields(11)
                                Dim vReverseUnits As String = breakFields(12)
                                Dim dLength As Integer = 0
                                Integer.TryParse(vTextLength, dLength)

                                Dim tEnd As Date = Now.AddMinutes(dLength)
                                Dim tEndString As String = tEnd.Year.ToString() & "," & tEnd.Month.ToString() & "," & tEnd.Day.ToString() & "," & tEnd.Hour.ToString() & "," & tEnd.Minute.ToString() & "," & tEnd.Second.ToString()

                                ' The same layout as the continuous case, so readers of either
                                ' Break string parse it the same way.
                                Dim breakString As String = "randomText," & vStart & "," & vTextLength & "," & vTextCase & ",break," & tEndString & "," & vReverseLength & "," & vReverseInterval & "," & vReverseUnits
                                sched.Break = breakString

                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()
                                Exit For
                            End If


                        End If

                    End If
                Next

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Ends a delayed break by keeping start, unit and length and writing "none" plus six zero time
    ''' fields, ten fields after the prefix in all. A continuous block changes its own Break; a
    ''' scheduled block changes the first active entry whose Break starts with "delay,". Each change
    ''' is saved and then broadcast.
    ''' </summary>
    Sub StopDelayBreak(blockId As String)

        Try
            If settings.Blocks(blockId).Type = "continuous" Then

                'handle continuous block

                If (settings.Blocks(blockId).Break.StartsWith("delay,")) Then

                    ' A delayed break has ten fields after the prefix, so a limit of 12 pieces
                    ' keeps them all apart.
                    Dim breakFields() = settings.Blocks(blockId).Break.Substring((settings.Blocks(blockId).Break.IndexOf(",") + 1)).Split(",", 12)
                    Dim start As String = breakFields(0)
                    Dim unit As String = breakFields(1)
                    Dim length As String = breakFields(2)
                    Dim mode As String = breakFields(3)

                    ' Example: start 5, unit m, length 15 gives "delay,5,m,15,none,0,0,0,0,0,0".
                    Dim breakString As String = "delay," & start & "," & unit & "," & length & ",none,0,0,0,0,0,0"
                    settings.Blocks(blockId).Break = breakString

                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()

                End If

            Else

                'handle scheduled block

                For Each sched In settings.Blocks(blockId).Schedule
                    Dim schedStart = Split(sched.StartTime, ",")
                    Dim schedEnd = Split(sched.EndTime, ",")

                    ' Day match, midnight rule and half-open window are the same as in
                    ' StopRandomTextBreak.
                    If Integer.Parse(schedStart(0)) = Now.DayOfWeek Then

                        Dim schedHour As Integer = Integer.Parse(schedEnd(1))
                        Dim schedMinute As Integer = Integer.Parse(schedEnd(2))

                        Dim schedStartTime As Date = New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(schedStart(1)), Integer.Parse(schedStart(2)), 0, 0)
                        Dim schedEnds As Date = New Date(Now.Year, Now.Month, Now.Day, schedHour, schedMinute, 0, 0)

                        If (schedHour = 0 AndAlso schedMinute = 0) Then
                            schedEnds = schedEnds.AddDays(1)
                        End If

                        If (schedStartTime <= Now AndAlso Now < schedEnds) Then
                            If (sched.Break.StartsWith("delay,")) Then

                                Dim breakFields() = sched.Break.Substring((sched.Break.IndexOf(",") + 1)).Split(",", 12)
                                Dim start As String = breakFields(0)
                                Dim unit As String = breakFields(1)
                                Dim length As String = breakFields(2)
                                Dim mode As String = breakFields(3)

                                Dim breakString As String = "delay," & start & "," & unit & "," & length & ",none,0,0,0,0,0,0"
                                sched.Break = breakString

                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()

                                Exit For
                            End If

                        End If

                    End If
                Next

            End If
        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Starts a delayed break. The start delay is turned into seconds from its unit, and the length
    ''' is added as minutes. The result is stored as the end time, with mode "delay". Example:
    ''' "delay,5,m,15,..." gives 300 seconds plus 15 minutes, so the end time is now plus 20
    ''' minutes. A scheduled block changes its first active entry with a delayed break. The change
    ''' is saved and broadcast.
    ''' </summary>
    Sub StartDelayBreak(blockId As String)

        Try
            If settings.Blocks(blockId).Type = "continuous" Then

                'handle continuous block

                If (settings.Blocks(blockId).Break.StartsWith("delay,")) Then

                    Dim breakFields() = settings.Blocks(blockId).Break.Substring((settings.Blocks(blockId).Break.IndexOf(",") + 1)).Split(",", 12)
                    Dim sStart As String = breakFields(0)
                    Dim sUnit As String = breakFields(1)
                    Dim sLength As String = breakFields(2)

                    Dim iStart As Integer = 0
                    Dim iLength As Integer = 0

                    ' Fields that fail to parse stay 0, so a bad start means no delay and a bad
                    ' length means no added minutes.
                    Integer.TryParse(sStart, iStart)
                    Integer.TryParse(sLength, iLength)

                    ' "m" multiplies by 60 and "h" by 3600; any other unit leaves the number as
                    ' seconds.
                    If sUnit = "m" Then
                        iStart = iStart * 60
                    ElseIf sUnit = "h" Then
                        iStart = iStart * 60 * 60
                    End If

                    Dim tEnd As Date = Now.AddSeconds(iStart)
                    ' The length is always added as minutes, whatever the unit of the start delay.
                    tEnd = tEnd.AddMinutes(iLength)
                    Dim tEndString As String = tEnd.Year.ToString() & "," & tEnd.Month.ToString() & "," & tEnd.Day.ToString() & "," & tEnd.Hour.ToString() & "," & tEnd.Minute.ToString() & "," & tEnd.Second.ToString()

                    ' The stored string has ten fields after the prefix: start, unit, length,
                    ' "delay" and the six end-time fields.
                    Dim breakString As String = "delay," & sStart & "," & sUnit & "," & sLength & ",delay," & tEndString
                    settings.Blocks(blockId).Break = breakString

                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()

                End If

            Else

                'handle scheduled block

                For Each sched In settings.Blocks(blockId).Schedule
                    Dim schedStart = Split(sched.StartTime, ",")
                    Dim schedEnd = Split(sched.EndTime, ",")

                    ' Day match, midnight rule and half-open window are the same as in
                    ' StopRandomTextBreak.
                    If Integer.Parse(schedStart(0)) = Now.DayOfWeek Then

                        Dim schedHour As Integer = Integer.Parse(schedEnd(1))
                        Dim schedMinute As Integer = Integer.Parse(schedEnd(2))

                        Dim schedStartTime As Date = New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(schedStart(1)), Integer.Parse(schedStart(2)), 0, 0)
                        Dim schedEnds As Date = New Date(Now.Year, Now.Month, Now.Day, schedHour, schedMinute, 0, 0)

                        If (schedHour = 0 AndAlso schedMinute = 0) Then
                            schedEnds = schedEnds.AddDays(1)
                        End If

                        If (schedStartTime <= Now AndAlso Now < schedEnds) Then
                            If (sched.Break.StartsWith("delay,")) Then

                                Dim breakFields() = sched.Break.Substring((sched.Break.IndexOf(",") + 1)).Split(",", 12)
                                Dim sStart As String = breakFields(0)
                                Dim sUnit As String = breakFields(1)
                                Dim sLength As String = breakFields(2)

                                Dim iStart As Integer = 0
                                Dim iLength As Integer = 0

                                Integer.TryParse(sStart, iStart)
                                Integer.TryParse(sLength, iLength)

                                If sUnit = "m" Then
                                    iStart = iStart * 60
                                ElseIf sUnit = "h" Then
                                    iStart = iStart * 60 * 60
                                End If

                                Dim tEnd As Date = Now.AddSeconds(iStart)
                                tEnd = tEnd.AddMinutes(iLength)
                                Dim tEndString As String = tEnd.Year.ToString() & "," & tEnd.Month.ToString() & "," & tEnd.Day.ToString() & "," & tEnd.Hour.ToString() & "," & tEnd.Minute.ToString() & "," & tEnd.Second.ToString()

                                ' The same layout as the continuous case, so StopDelayBreak can
                                ' parse either one.
                                Dim breakString As String = "delay," & sStart & "," & sUnit & "," & sLength & ",delay," & tEndString
                                sched.Break = breakString

                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()

                                Exit For
                            End If

                        End If

                    End If
                Next

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends one "-reload-settings" line to the service pipe and then to the helper pipe, both on
    ''' the local machine. Each gets up to 500 ms to connect. The two attempts are in separate Try
    ''' blocks, so a service that isn't running neither stops the helper from being told nor raises
    ''' an error to the caller.
    ''' </summary>
    Sub PipeSettingsReloadMessage()
        Dim pipeClientApp As NamedPipeClientStream = New NamedPipeClientStream("CTBAppToService")
        ' Encoding.Unicode writes UTF-16, so the listening end must read the line as UTF-16.
        Dim stream As StreamWriter = New StreamWriter(pipeClientApp, Encoding.Unicode)
        Dim pipeClientHelper As NamedPipeClientStream = New NamedPipeClientStream("CTBAppToHelper")
        Dim streamHelper As StreamWriter = New StreamWriter(pipeClientHelper, Encoding.Unicode)

        Try
            pipeClientApp.Connect(500)
            stream.WriteLine("-reload-settings")
            ' Flush pushes the buffered line into the pipe before the writer and pipe are
            ' disposed.
            stream.Flush()
            stream.Dispose()
            pipeClientApp.Dispose()
        Catch ex As Exception
            ' A failed connect or write still releases the pipe; the writer holds no handle of
            ' its own, and disposing it would flush again and throw.
            pipeClientApp.Dispose()
        End Try

        Try
            pipeClientHelper.Connect(500)
            streamHelper.WriteLine("-reload-settings")
            streamHelper.Flush()
            streamHelper.Dispose()
            pipeClientHelper.Dispose()
        Catch ex As Exception
            ' A failed connect or write still releases the pipe; the writer holds no handle of
            ' its own, and disposing it would flush again and throw.
            pipeClientHelper.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reloads settings from the database into memory and then hands the result of SendSettings to
    ''' the page's ForceSettingsUpdate script, so the page shows what is stored rather than its own
    ''' copy.
    ''' </summary>
    Sub ForceSettingsReload()

        LoadSettings()
        web.Document.InvokeScript("ForceSettingsUpdate", {SendSettings()})

    End Sub

    Private Function DeobfuscateString(obfuscated As String, key As Integer) As String
        ' Convert hex pairs back to bytes
        Dim bytes = Enumerable.Range(0, obfuscated.Length \ 2).Select(Function(i) obfuscated.Substring(i * 2, 2)).ToArray()
        Dim byteList As New List(Of Byte)()
        For Each b As String In bytes
            ' Adding 256 keeps the value positive before Mod, since VB's Mod keeps the sign of the
            ' left side; e.g. hex "05" with key 10 gives 5 - 10 + 256 = 251.
            Dim originalByte As Integer = (Convert.ToInt32(b, 16) - key + 256) Mod 256
            byteList.Add(CByte(originalByte))
        Next
        ' Convert bytes back to the original UTF-8 string
        Return Encoding.UTF8.GetString(byteList.ToArray())
    End Function

    ''' <summary>
    ''' Adds the key to each UTF-8 byte modulo 256 and writes it as two uppercase hex digits, after
    ''' "CTB" and the key in decimal. Example: "A" (byte 65) with key 20 gives 85, hex "55", so the
    ''' output is "CTB2055". LoadSettings reads exactly two key digits after the prefix, so a round
    ''' trip needs a key from 10 to 99.
    ''' </summary>
    Private Function ObfuscateString(input As String, key As Integer) As String
        ' Convert the input string to UTF-8 bytes
        Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)

        ' Obfuscate each byte by adding the key (wrapping around at 256)
        Dim obfuscatedBytes As New StringBuilder()
        For Each b As Byte In inputBytes
            ' Example of the wrap: byte 250 with key 10 gives 260 Mod 256 = 4, written "04".
            Dim obfuscatedByte As Integer = (b + key) Mod 256
            obfuscatedBytes.Append(obfuscatedByte.ToString("X2"))
        Next

        ' Return obfuscated bytes as a hex string
        Return "CTB" & key.ToString & obfuscatedBytes.ToString()
    End Function

    ''' <summary>
    ''' Encodes the text as UTF-8 and then Base64; e.g. "hi" becomes "aGk=".
    ''' </summary>
    Function ToBase64(input As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(input))
    End Function

    Private Sub LoadSettings()
        ' Retrieve stored settings JSON from the database
        Try

            Dim versionCommand = New SQLiteCommand("PRAGMA user_version", dbHelper)
            Dim version As Integer = CType(versionCommand.ExecuteScalar(), Integer)

            If version <= 3 Then
                ' End stops the whole process straight away, so nothing after this call runs.
                Process.Start(System.AppDomain.CurrentDomain.BaseDirectory & "\ServiceHub.Helper.exe", "-first-run")
                End
            Else
                Dim selectCommand As SQLiteCommand = New SQLiteCommand("SELECT value from settings where key = 'settings'", dbApp)
                Dim currentSettings As String = TryCast(selectCommand.ExecuteScalar(), String)
                If currentSettings IsNot Nothing AndAlso currentSettings <> "" Then
                    Dim settingsJson As String = currentSettings
                    If currentSettings.StartsWith("CTB") Then
                        ' The two characters after "CTB" are the decimal key and the rest is hex,
                        ' e.g. "CTB42..." uses key 42; a non-numeric key makes Integer.Parse throw
                        ' into the Catch below.
                        Dim transformKey As Integer = Integer.Parse(currentSettings.Substring(3, 2))
                        settingsJson = DeobfuscateString(currentSettings.Substring(5), transformKey)
                    End If
                    ' The current settings object only supplies the type to deserialize into; the
                    ' result replaces it.
                    settings = JsonConvert.DeserializeAnonymousType(Of Settings)(settingsJson, settings)
                Else
                    ResetSettings()
                End If
            End If
        Catch e As Exception
            WriteError(e)
            MsgBox("The database where your settings are stored is locked and can't be read. Try opening ZenriDex Blocker in a few seconds.", vbExclamation, "Error Reading Database")
            End
        End Try
    End Sub
    ''' <summary>
    ''' Writes the built-in default settings JSON as plain text, without the "CTB" prefix. It then
    ''' reads the row back and deserializes it, so the in-memory settings match what is stored.
    ''' INSERT OR REPLACE on the fixed key 'settings' keeps a single row. Any failure is logged,
    ''' shown to the user and ends the process.
    ''' </summary>
    Private Sub ResetSettings()

        Try

            ' Two disabled continuous blocks plus global and additional options; every flag is
            ' stored as the string "true" or "false", not as a JSON boolean.
            Dim defaultSettings As String = "{""blocks"":{""Frozen Turkey"":{""enabled"":""false"",""autostart"":""none"",""type"":""continuous"",""timer"":"""",""startTime"":"""",""lock"":""none"",""lockUnblock"":""true"",""restartUnblock"":""false"",""break"":""none"",""password"":"""",""randomTextLength"":"""",""window"":"""",""users"":""all"",""web"":[],""exceptions"":[],""apps"":[""frozen:lock""],""schedule"":[],""customUsers"":[]},""Distractions"":{""enabled"":""false"",""autostart"":""none"",""type"":""continuous"",""timer"":"""",""startTime"":"""",""lock"":""none"",""lockUnblock"":""true"",""restartUnblock"":""true"",""break"":""none"",""password"":"""",""randomTextLength"":"""",""window"":"""",""users"":""all"",""web"":[""bsky.app"",""chess.com"",""dailymotion.com"",""discord.com"",""disneyplus.com"",""facebook.com"",""fandom.com"",""imgur.com"",""instagram.com"",""netflix.com"",""pinterest.com"",""primevideo.com"",""reddit.com"",""roblox.com"",""tiktok.com"",""tumblr.com"",""twitch.tv"",""whatsapp.com"",""x.com"",""youtube.com""],""exceptions"":[""file://*.*""],""apps"":[],""schedule"":[],""customUsers"":[]}},""settings"":{""show24hour"":""false"",""weekStart"":""sunday"",""theme"":""system"",""closeToTray"":""true"",""openStartup"":""false"",""showExtensionWarning"":""true"",""blockAllowance"":""false"",""showNoLockSet"":""true"",""showNoSchedule"":""true"",""showAutostart"":""false"",""showEditBreakSchedule"":""true"",""openStartupTray"":""true"",""notifyDone"":""true"",""notifyStart"":""true"",""notifyEnd"":""true"",""notifyBreak"":""true"",""notifyAllowance"":""true"",""notifyBlock"":""true"",""notifyWarning"":""true"",""notifyWarningPeriod"":""2"",""notifyWarningAllowance"":""true"",""notifyAllowancePeriod"":""2"",""notifyIntense"":""false"",""notifyDoneRange"":""true"",""notifyDoneDelay"":""true"",""notifyDelayStart"":""true"",""notifyBreakEnd"":""true"",""notifyAutostart"":""true"",""notifyWarningAutostart"":""true"",""notifyWarningAutostartPeriod"":""2"",""blockMode"":""exit"",""frozenTurkeyMode"":""false"",""blockCharity"":""false"",""blockUnsupported"":""true"",""blockInstaller"":""false"",""blockTaskManager"":""false"",""blockTaskManagerChrome"":""false"",""blockTimeChange"":""false"",""blockUserChange"":""false"",""blockEmbedded"":""false"",""blockInactive"":""false"",""forceAllowFile"":""false"",""extensionGracePeriod"":""60"",""password"":"""",""passwordStrict"":""blocks,stats,settings"",""statsEnabled"":""true"",""statsEnabledIncognito"":""true"",""statsStrict"":""false""},""additional"":{""paused"":""false"",""proStatus"":""free"",""trialEnd"":"""",""updateAvailable"":""false"",""browserList"":"""",""forceExtensionInstall"":""false"",""scheduleShowAll"":""false"",""blocksOrder"":""az"",""win10"":[],""users"":[]}}"

            Dim setCommand As SQLiteCommand = New SQLiteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @settings)", dbApp)
            ' The JSON goes in as a parameter, so its quotes need no escaping in the SQL text.
            setCommand.Parameters.Add(New SQLiteParameter("@settings", defaultSettings))
            setCommand.ExecuteNonQuery()
            ' Reading back through the same query as LoadSettings proves the row is readable
            ' before settings are replaced.
            Dim selectCommand As SQLiteCommand = New SQLiteCommand("SELECT value from settings where key = 'settings'", dbApp)
            Dim currentSettings As String = TryCast(selectCommand.ExecuteScalar(), String)
            If currentSettings IsNot Nothing AndAlso currentSettings <> "" Then
                settings = JsonConvert.DeserializeAnonymousType(Of Settings)(currentSettings, settings)
            End If

        Catch e As Exception
            WriteError(e)
            MsgBox("Your settings could not be reset. Try opening ZenriDex Blocker in a few seconds.", vbExclamation, "Error Resetting Settings")
            End
        End Try

    End Sub

    ''' <summary>
    ''' Sets ignoreFirefoxPrivateBrowsing to True when the browser policy value
    ''' DisablePrivateBrowsing is 1, checking the machine-wide key first and then the current user's
    ''' key. Each check has its own Try, so an error reading the machine key still lets the user key
    ''' be checked. If neither check succeeds with 1, the field ends False.
    ''' </summary>
    Private Sub SetFirefoxPrivateBrowsing()
        ' If Firefox has been set to ignore private browsing, keep it that way
        Try
            ' AndAlso stops at the first missing key or value, so the Integer conversion runs only
            ' when the value exists.
            If GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox") IsNot Nothing AndAlso GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox").GetValue("DisablePrivateBrowsing") IsNot Nothing AndAlso CType(GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox").GetValue("DisablePrivateBrowsing"), Integer) = 1 Then
                ignoreFirefoxPrivateBrowsing = True
                Return
            End If
        Catch e As Exception

        End Try

        Try
            ' The same test against the current user's hive; a 1 here is enough even if the
            ' machine-wide value is absent.
            If GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox", False) IsNot Nothing AndAlso GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox", False).GetValue("DisablePrivateBrowsing") IsNot Nothing AndAlso CType(GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox", False).GetValue("DisablePrivateBrowsing"), Integer) = 1 Then
                ignoreFirefoxPrivateBrowsing = True
                Return
            End If
        Catch e As Exception

        End Try

        ignoreFirefoxPrivateBrowsing = False
    End Sub

End Class
