' Manages block state kept as comma-separated strings inside the settings object. It clears a past
' timed autostart, resets a delay lock, and starts or stops random-text and delay breaks; it also
' loads, resets and broadcasts those settings. Continuous blocks keep their break in the block's
' own Break field. Other blocks keep one break per Schedule entry, and only the entry active right
' now for today's weekday is changed. Each break change calls WriteSettingsToDatabase and then
' PipeSettingsReloadMessage, which asks the listeners on two named pipes to reload. LoadSettings
' reads JSON from the settings table, falls back to ResetSettings when the row is missing or
' empty, and ends the process when the schema version is below 4 or reading fails.
Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns a one-off "time," autostart into "none" once its start moment has been reached. Any
    ''' other autostart value is left alone. The change is made in memory only; nothing is written
    ''' to the database or piped here.
    ''' </summary>
    Public Sub ClearTimedAutostartIfPast(ByVal blockId As String)
        If settings.Blocks(blockId).Autostart.StartsWith("time,") Then
            ' Everything after the first comma is split into year, month, day, hour and minute, in
            ' that order.
            Dim autos As String() = Tools.Split(settings.Blocks(blockId).Autostart.Substring(settings.Blocks(blockId).Autostart.IndexOf(",") + 1), ",")
            Dim startYear As String = autos(0)
            Dim startMonth As String = autos(1)
            Dim startDay As String = autos(2)
            Dim startHour As String = autos(3)
            Dim startMinute As String = autos(4)
            Dim startYearInt As Integer = 0
            Dim startMonthInt As Integer = 0
            Dim startDayInt As Integer = 0
            Dim startHourInt As Integer = 0
            Dim startMinuteInt As Integer = 0
            ' A field that fails to parse stays 0. A zero year, month or day makes the Date
            ' constructor throw ArgumentOutOfRangeException, and fewer than five fields throws
            ' IndexOutOfRangeException above; neither is caught in this method.
            Integer.TryParse(startYear, startYearInt)
            Integer.TryParse(startMonth, startMonthInt)
            Integer.TryParse(startDay, startDayInt)
            Integer.TryParse(startHour, startHourInt)
            Integer.TryParse(startMinute, startMinuteInt)
            Dim startTime As Date = New Date(startYearInt, startMonthInt, startDayInt, startHourInt, startMinuteInt, 0, 0)

            ' The test is inclusive. An autostart set for today at hour 9, minute 30 is cleared by
            ' a call made at exactly 09:30:00, and every later call clears it as well.
            If startTime <= Now Then
                settings.Blocks(blockId).Autostart = "none"
            End If
        End If
    End Sub


    ''' <summary>
    ''' Ends an active delay lock by resetting its state while keeping its configuration. Any lock
    ''' that is not a delay lock is removed entirely. The Timer field is cleared on both paths.
    ''' </summary>
    Public Sub StopDelayLock(ByVal blockId As String)
        Try
            If settings.Blocks(blockId).Lock.StartsWith("delay,") Then ' If it does start with a delay lock
                ' The first comma separates the word "delay" from its fields; the fields are
                ' start, unit, length, then the state and the time fields.
                Dim lockFields As String() = Tools.Split(settings.Blocks(blockId).Lock.Substring(settings.Blocks(blockId).Lock.IndexOf(",") + 1), ",") ' We split it to get the values we need and strip the word "delay"
                Dim lockStart As String = lockFields(0)
                Dim lockUnit As String = lockFields(1)
                Dim lockLength As String = lockFields(2)
                ' This keeps the delay start, unit and length, forces the state back to "unlocked"
                ' and zeroes the six time fields.
                Dim delayString As String = "delay," + lockStart + "," + lockUnit + "," + lockLength + ",unlocked,0,0,0,0,0,0" ' We rebuild the delay to remove the state (like break) and set the block back to unlocked

                ' Like ClearTimedAutostartIfPast, this only changes the in-memory settings. Unlike
                ' the break methods below, it neither writes to the database nor sends the reload
                ' message.
                settings.Blocks(blockId).Lock = delayString
                settings.Blocks(blockId).Timer = ""
            Else ' If it's not starting with a delay lock, set it to none
                ' Any exception, such as a delay lock with fewer than three fields, is swallowed
                ' by the Catch and leaves Lock unchanged.
                settings.Blocks(blockId).Lock = "none"
                settings.Blocks(blockId).Timer = ""
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns a random-text break to the "none" state while keeping its text length, break length,
    ''' case and reverse settings. Both paths use the same rebuild; they differ only in which Break
    ''' string they edit.
    ''' </summary>
    Public Sub StopRandomTextBreak(ByVal blockId As String)
        Try
            ' The comparison is exact, so any Type other than "continuous" takes the schedule path
            ' below.
            If settings.Blocks(blockId).Type = "continuous" Then
                If settings.Blocks(blockId).Break.StartsWith("randomText,") Then ' If it does start with a random text break,
                    Dim breakValue As String = settings.Blocks(blockId).Break.Substring(settings.Blocks(blockId).Break.IndexOf(",") + 1) ' We take the value of the break without its type
                    ' The limit of 13 matches the layout after "randomText,": text length, break
                    ' length, case, state, six end-time fields, then reverse length, interval and
                    ' units. Any extra commas stay inside the last element.
                    Dim breakArr As String() = breakValue.Split(New Char() {","c}, 13)
                    Dim textLength As String = breakArr(0)
                    Dim breakLength As String = breakArr(1)
                    Dim textCase As String = breakArr(2)
                    Dim breakState As String = breakArr(3)
                    ' Indices 4 to 9 hold the end time written by StartRandomTextUnblock. They are
                    ' dropped here and replaced with zeros.
                    Dim reverseLength As String = breakArr(10)
                    Dim reverseInterval As String = breakArr(11)
                    Dim reverseUnits As String = breakArr(12)

                    ' For example, "randomText,20,15,lower,break,<six time fields>,a,b,c" becomes
                    ' "randomText,20,15,lower,none,0,0,0,0,0,0,a,b,c".
                    Dim breakString = "randomText," + textLength + "," + breakLength + "," + textCase + ",none,0,0,0,0,0,0," + reverseLength + "," + reverseInterval + "," + reverseUnits 'We set the break status back to none

                    settings.Blocks(blockId).Break = breakString
                    ' The database is updated before the listeners are told to reload.
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            Else
                ' StartTime is read as weekday, hour, minute. EndTime is read only for hour and
                ' minute, so each window is taken to start and end on today's date.
                For Each sch As Schedule In settings.Blocks(blockId).Schedule
                    Dim startFields() As String = Tools.Split(sch.StartTime, ",")
                    Dim endFields() As String = Tools.Split(sch.EndTime, ",")
                    ' Now.DayOfWeek counts Sunday as 0 through Saturday as 6, so stored weekdays
                    ' must use that numbering. A non-numeric field throws FormatException, which
                    ' the outer Catch swallows, leaving every entry unchanged.
                    If Integer.Parse(startFields(0)) = Now.DayOfWeek Then
                        Dim endHour As Integer = Integer.Parse(endFields(1))
                        Dim endMinute As Integer = Integer.Parse(endFields(2))
                        Dim startTime As New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(startFields(1)), Integer.Parse(startFields(2)), 0, 0)
                        Dim endTime As New Date(Now.Year, Now.Month, Now.Day, endHour, endMinute, 0, 0)
                        ' An end of 0:00 means midnight at the close of the day. For example,
                        ' start "1,22,0" and end "x,0,0" on a Monday at 23:15 give 22:00 today and
                        ' 00:00 tomorrow, so the entry counts as active.
                        If endHour = 0 AndAlso endMinute = 0 Then
                            endTime = endTime.AddDays(1)
                        End If

                        ' The window is half-open: it includes its start minute and excludes its
                        ' end.
                        If startTime <= Now AndAlso Now < endTime Then
                            ' An active entry whose break is not random-text is skipped, and the
                            ' loop goes on to later entries.
                            If sch.Break.StartsWith("randomText,") Then ' If it does start with a random text break,
                                Dim breakValue As String = sch.Break.Substring(sch.Break.IndexOf(",") + 1) ' We take the value of the break without its type
                                Dim breakArr As String() = breakValue.Split(New Char() {","c}, 13)
                                Dim textLength As String = breakArr(0)
                                Dim breakLength As String = breakArr(1)
                                Dim textCase As String = breakArr(2)
                                Dim breakState As String = breakArr(3)
                                Dim reverseLength As String = breakArr(10)
                                Dim reverseInterval As String = breakArr(11)
                                Dim reverseUnits As String = breakArr(12)
                                Dim breakString = "randomText," + textLength + "," + breakLength + "," + textCase + ",none,0,0,0,0,0,0," + reverseLength + "," + reverseInterval + "," + reverseUnits 'We set the break status back to none

                                sch.Break = breakString
                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()
                                ' At most one schedule entry is changed and saved per call.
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
    ''' Puts a random-text break into the "break" state with an end time of now plus the break
    ''' length in minutes. It selects the Break string exactly as StopRandomTextBreak does and keeps
    ''' the same 13-field layout.
    ''' </summary>
    Public Sub StartRandomTextUnblock(ByVal blockId As String)
        Try
            If settings.Blocks(blockId).Type = "continuous" Then
                If settings.Blocks(blockId).Break.StartsWith("randomText,") Then ' If it does start with a random text break,
                    Dim breakValue As String = settings.Blocks(blockId).Break.Substring(settings.Blocks(blockId).Break.IndexOf(",") + 1) ' We take the value of the break without its type
                    Dim breakArr As String() = breakValue.Split(New Char() {","c}, 13)
                    Dim textLength As String = breakArr(0)
                    Dim breakLength As String = breakArr(1)
                    Dim textCase As String = breakArr(2)
                    Dim breakState As String = breakArr(3)
                    Dim reverseLength As String = breakArr(10)
                    Dim reverseInterval As String = breakArr(11)
                    Dim reverseUnits As String = breakArr(12)
                    Dim breakLengthInt As Integer = 0
                    ' A non-numeric break length becomes 0, so the break ends at the current
                    ' second.
                    Integer.TryParse(breakLength, breakLengthInt)
                    ' For example, a break length of "15" at 14:50:10 gives an end of 15:05:10 on
                    ' the same day.
                    Dim endDate As Date = Now.AddMinutes(breakLengthInt)
                    ' The fields are unpadded year, month, day, hour, minute and second. The
                    ' 15:05:10 example ends in "15,5,10".
                    Dim endDateString = endDate.Year.ToString + "," + endDate.Month.ToString + "," + endDate.Day.ToString + "," + endDate.Hour.ToString + "," + endDate.Minute.ToString + "," + endDate.Second.ToString 'We use that value to figure out when the break should end

                    ' The end time fills indices 4 to 9 after the "break" state, which
                    ' StopRandomTextBreak later replaces with zeros.
                    Dim breakString = "randomText," + textLength + "," + breakLength + "," + textCase + ",break," + endDateString + "," + reverseLength + "," + reverseInterval + "," + reverseUnits 'We change the break status to break
                    settings.Blocks(blockId).Break = breakString
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            Else
                ' Only the entry for today's weekday whose window contains now is considered, with
                ' a 0:00 end meaning midnight, as in StopRandomTextBreak.
                For Each sch As Schedule In settings.Blocks(blockId).Schedule
                    Dim startFields() As String = Tools.Split(sch.StartTime, ",")
                    Dim endFields() As String = Tools.Split(sch.EndTime, ",")
                    If Integer.Parse(startFields(0)) = Now.DayOfWeek Then
                        Dim endHour As Integer = Integer.Parse(endFields(1))
                        Dim endMinute As Integer = Integer.Parse(endFields(2))
                        Dim startTime As New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(startFields(1)), Integer.Parse(startFields(2)), 0, 0)
                        Dim endTime As New Date(Now.Year, Now.Month, Now.Day, endHour, endMinute, 0, 0)
                        If endHour = 0 AndAlso endMinute = 0 Then
                            endTime = endTime.AddDays(1)
                        End If

                        If startTime <= Now AndAlso Now < endTime Then
                            If sch.Break.StartsWith("randomText,") Then ' If it does start with a random text break,
                                Dim breakValue As String = sch.Break.Substring(sch.Break.IndexOf(",") + 1) ' We take the value of the break without its type
                                Dim breakArr As String() = breakValue.Split(New Char() {","c}, 13)
                                Dim textLength As String = breakArr(0)
                                Dim breakLength As String = breakArr(1)
                                Dim textCase As String = breakArr(2)
                                Dim breakState As String = breakArr(3)
                                Dim reverseLength As String = breakArr(10)
                                Dim reverseInterval As String = breakArr(11)
                                Dim reverseUnits As String = breakArr(12)
                                Dim breakLengthInt As Integer = 0
                                Integer.TryParse(breakLength, breakLengthInt)
                                ' The break length is counted from the moment of this call, not
                                ' from the start of the schedule window.
                                Dim endDate As Date = Now.AddMinutes(breakLengthInt)
                                Dim endDateString = endDate.Year.ToString + "," + endDate.Month.ToString + "," + endDate.Day.ToString + "," + endDate.Hour.ToString + "," + endDate.Minute.ToString + "," + endDate.Second.ToString 'We use that value to figure out when the break should end

                                Dim breakString = "randomText," + textLength + "," + breakLength + "," + textCase + ",break," + endDateString + "," + reverseLength + "," + reverseInterval + "," + reverseUnits 'We change the break status to break
                                sch.Break = breakString
                                WriteSettingsToDatabase()
                                PipeSettingsReloadMessage()
                                ' Only the first active random-text entry is put into the break
                                ' state.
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
    ''' Returns a delay break to the "none" state, zeroing its six end-time fields. It chooses
    ''' between the block's own Break and the active schedule entry just as the random-text methods
    ''' do.
    ''' </summary>
    Public Sub StopDelayBreak(ByVal blockId As String)
        Try
            If settings.Blocks(blockId).Type = "continuous" Then
                If settings.Blocks(blockId).Break.StartsWith("delay,") Then ' If it does start with a delay break,
                    Dim breakValue As String = settings.Blocks(blockId).Break.Substring(settings.Blocks(blockId).Break.IndexOf(",") + 1) ' We take the value of the break without its type
                    ' The limit of 12 is larger than the ten fields a delay break has after its
                    ' type, so no fields are merged. Only the first three are used.
                    Dim breakArr As String() = breakValue.Split(New Char() {","c}, 12)
                    Dim startDelay As String = breakArr(0)
                    Dim delayUnit As String = breakArr(1)
                    Dim breakLength As String = breakArr(2)
                    Dim breakState As String = breakArr(3)

                    ' Only the start delay, its unit and the break length survive; anything after
                    ' index 3 is discarded.
                    Dim delayString = "delay," + startDelay + "," + delayUnit + "," + breakLength + ",none,0,0,0,0,0,0" 'We set the break status back to none

                    settings.Blocks(blockId).Break = delayString
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            Else
                ' The same weekday and time-window test selects the schedule entry, and only the
                ' first active delay entry is reset.
                For Each sch As Schedule In settings.Blocks(blockId).Schedule
                    Dim startFields() As String = Tools.Split(sch.StartTime, ",")
                    Dim endFields() As String = Tools.Split(sch.EndTime, ",")
                    If Integer.Parse(startFields(0)) = Now.DayOfWeek Then
                        Dim endHour As Integer = Integer.Parse(endFields(1))
                        Dim endMinute As Integer = Integer.Parse(endFields(2))
                        Dim startTime As New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(startFields(1)), Integer.Parse(startFields(2)), 0, 0)
                        Dim endTime As New Date(Now.Year, Now.Month, Now.Day, endHour, endMinute, 0, 0)
                        If endHour = 0 AndAlso endMinute = 0 Then
                            endTime = endTime.AddDays(1)
                        End If

                        If startTime <= Now AndAlso Now < endTime Then
                            If sch.Break.StartsWith("delay,") Then ' If it does start with a delay break,
                                Dim breakValue As String = sch.Break.Substring(sch.Break.IndexOf(",") + 1) ' We take the value of the break without its type
                                Dim breakArr As String() = breakValue.Split(New Char() {","c}, 12)
                                Dim startDelay As String = breakArr(0)
                                Dim delayUnit As String = breakArr(1)
                                Dim breakLength As String = breakArr(2)
                                Dim breakState As String = breakArr(3)

                                Dim delayString = "delay," + startDelay + "," + delayUnit + "," + breakLength + ",none,0,0,0,0,0,0" 'We set the break status back to none

                                sch.Break = delayString
                                ' As on the continuous path, the database write comes before the
                                ' reload message.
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
    ''' Starts a delay break by storing the moment the whole delay-plus-break period ends. The
    ''' "delay" state and the end time are what StopDelayBreak later resets.
    ''' </summary>
    Public Sub StartDelayBreak(ByVal blockId As String)
        Try
            If settings.Blocks(blockId).Type = "continuous" Then
                If settings.Blocks(blockId).Break.StartsWith("delay,") Then ' If it does start with a delay break,
                    Dim breakValue As String = settings.Blocks(blockId).Break.Substring(settings.Blocks(blockId).Break.IndexOf(",") + 1) ' We take the value of the break without its type
                    Dim breakArr As String() = breakValue.Split(New Char() {","c}, 12)
                    Dim startDelay As String = breakArr(0)
                    Dim delayUnit As String = breakArr(1)
                    Dim breakLength As String = breakArr(2)
                    Dim startDelaySeconds As Integer = 0
                    Dim breakLengthMinutes As Integer = 0
                    ' Values that fail to parse become 0, so a malformed delay or length adds no
                    ' time.
                    Integer.TryParse(startDelay, startDelaySeconds)
                    Integer.TryParse(breakLength, breakLengthMinutes)
                    ' The start delay is in seconds unless the unit is "m" or "h"; any other unit
                    ' is treated as seconds.
                    If delayUnit = "m" Then
                        startDelaySeconds *= 60 'If the break is minutes it's converted to seconds
                    ElseIf delayUnit = "h" Then
                        ' Above 596523 hours the product exceeds Integer.MaxValue (596524 × 3600 =
                        ' 2147486400). The resulting OverflowException is swallowed by the Catch,
                        ' and Break is left unchanged.
                        startDelaySeconds = startDelaySeconds * 60 * 60 'If the break is hours it's converted to seconds 
                    End If
                    ' The stored time is the end of the break, not the end of the delay. For
                    ' example, "delay,5,m,10" at 12:00:00 gives 300 seconds plus 10 minutes, so
                    ' the end is 12:15:00.
                    Dim endDate As Date = Now.AddSeconds(startDelaySeconds) 'We use that value to figure out when the delay should end
                    endDate = endDate.AddMinutes(breakLengthMinutes) 'We use that value to figure out when the delay should end
                    Dim endDateString As String = endDate.Year.ToString + "," + endDate.Month.ToString + "," + endDate.Day.ToString + "," + endDate.Hour.ToString + "," + endDate.Minute.ToString + "," + endDate.Second.ToString

                    ' The result has ten fields after the type. The 12:15:00 example becomes
                    ' "delay,5,m,10,delay,<year>,<month>,<day>,12,15,0".
                    Dim delayString As String = "delay," + startDelay + "," + delayUnit + "," + breakLength + "," + "delay" + "," + endDateString 'We change the break status to delay

                    'OK the system now knows when the delay is supposed to end because of this and the delay will start timing down
                    settings.Blocks(blockId).Break = delayString
                    WriteSettingsToDatabase()
                    PipeSettingsReloadMessage()
                End If
            Else
                ' Schedule blocks update only the first entry that is active now for today's
                ' weekday and holds a delay break.
                For Each sch As Schedule In settings.Blocks(blockId).Schedule
                    Dim startFields() As String = Tools.Split(sch.StartTime, ",")
                    Dim endFields() As String = Tools.Split(sch.EndTime, ",")
                    If Integer.Parse(startFields(0)) = Now.DayOfWeek Then
                        Dim endHour As Integer = Integer.Parse(endFields(1))
                        Dim endMinute As Integer = Integer.Parse(endFields(2))
                        Dim startTime As New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(startFields(1)), Integer.Parse(startFields(2)), 0, 0)
                        Dim endTime As New Date(Now.Year, Now.Month, Now.Day, endHour, endMinute, 0, 0)
                        If endHour = 0 AndAlso endMinute = 0 Then
                            endTime = endTime.AddDays(1)
                        End If

                        If startTime <= Now AndAlso Now < endTime Then
                            If sch.Break.StartsWith("delay,") Then ' If it does start with a delay break,
                                Dim breakValue As String = sch.Break.Substring(sch.Break.IndexOf(",") + 1) ' We take the value of the break without its type
                                Dim breakArr As String() = breakValue.Split(New Char() {","c}, 12)
                                Dim startDelay As String = breakArr(0)
                                Dim delayUnit As String = breakArr(1)
                                Dim breakLength As String = breakArr(2)
                                Dim startDelaySeconds As Integer = 0
                                Dim breakLengthMinutes As Integer = 0
                                Integer.TryParse(startDelay, startDelaySeconds)
                                Integer.TryParse(breakLength, breakLengthMinutes)
                                If delayUnit = "m" Then
                                    startDelaySeconds *= 60 'If the break is minutes it's converted to seconds
                                ElseIf delayUnit = "h" Then
                                    startDelaySeconds = startDelaySeconds * 60 * 60 'If the break is hours it's converted to seconds 
                                End If
                                Dim endDate As Date = Now.AddSeconds(startDelaySeconds) 'We use that value to figure out when the delay should end
                                endDate = endDate.AddMinutes(breakLengthMinutes) 'We use that value to figure out when the delay should end
                                Dim endDateString As String = endDate.Year.ToString + "," + endDate.Month.ToString + "," + endDate.Day.ToString + "," + endDate.Hour.ToString + "," + endDate.Minute.ToString + "," + endDate.Second.ToString

                                Dim delayString As String = "delay," + startDelay + "," + delayUnit + "," + breakLength + "," + "delay" + "," + endDateString 'We change the break status to delay

                                'OK the system now knows when the delay is supposed to end because of this and the delay will start timing down
                                sch.Break = delayString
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
    ''' Sends the line "-reload-settings" to two local named-pipe servers, "CTBAppToService" and
    ''' "CTBAppToHelper". Each has its own connect and write, so the second is tried even when the
    ''' first fails.
    ''' </summary>
    Public Sub PipeSettingsReloadMessage()
        ' A client created from a name alone targets the local machine and opens the pipe for both
        ' reading and writing.
        Dim pipeClientApp As New System.IO.Pipes.NamedPipeClientStream("CTBAppToService")
        Dim objWriterApp As New System.IO.StreamWriter(pipeClientApp, System.Text.Encoding.Unicode)
        Dim pipeClientHelper As New System.IO.Pipes.NamedPipeClientStream("CTBAppToHelper")
        Dim objWriterHelper As New System.IO.StreamWriter(pipeClientHelper, System.Text.Encoding.Unicode)

        Try
            ' Connect waits at most 500 ms and throws TimeoutException when no server is
            ' listening. Such errors are caught, so a missing listener just means it gets no
            ' message.
            pipeClientApp.Connect(500)
            ' The writer encodes text as UTF-16 little-endian, so the servers must read in that
            ' encoding.
            objWriterApp.WriteLine("-reload-settings")
            objWriterApp.Flush()
            objWriterApp.Dispose()
            pipeClientApp.Dispose()
        Catch ex As Exception
            ' A failed connect or write still releases the pipe; the writer holds no handle of
            ' its own, and disposing it would flush again and throw.
            pipeClientApp.Dispose()
        End Try
        ' This block mirrors the one above for the helper pipe, with the same 500 ms limit.
        Try
            pipeClientHelper.Connect(500)
            objWriterHelper.WriteLine("-reload-settings")
            objWriterHelper.Flush()
            objWriterHelper.Dispose()
            pipeClientHelper.Dispose()
        Catch ex As Exception
            ' On failure only the pipe is released, as in the first block.
            pipeClientHelper.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Reloads settings from the database and passes the result of SendSettings to the page script
    ''' ForceSettingsUpdate. Any exception from the script call is swallowed.
    ''' </summary>
    Public Sub ForceSettingsReload()
        Try
            ' LoadSettings can end the whole process, on an old schema or a read error, before the
            ' script is reached.
            LoadSettings()
            web.Document.InvokeScript("ForceSettingsUpdate", New Object() {SendSettings()})
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Encodes text as "CTB", the decimal key, then each UTF-8 byte raised by the key modulo 256
    ''' and written as two uppercase hex digits. For example, "A" (byte 65) with key 20 gives 85,
    ''' hex "55", so the result is "CTB2055". A byte of 250 with key 20 wraps to 14 and is written
    ''' "0E".
    ''' </summary>
    Private Function ObfuscateString(input As String, key As Integer) As String
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(input)
        Dim obfuscatedBuilder As New Text.StringBuilder()

        For Each b As Byte In bytes
            Dim obfuscatedByte As Integer = (b + key) Mod 256
            obfuscatedBuilder.Append(obfuscatedByte.ToString("X2"))
        Next

        ' LoadSettings reads exactly two characters after "CTB" as the key, so only keys from 10
        ' to 99 are read back intact.
        Return "CTB" + key.ToString() + obfuscatedBuilder.ToString()
    End Function

    ''' <summary>
    ''' Returns the Base64 form of the UTF-8 bytes. For example, "hi" (bytes 0x68, 0x69) gives
    ''' "aGk=".
    ''' </summary>
    Public Function ToBase64(ByVal input As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(input))
    End Function

    ''' <summary>
    ''' Fills the settings object from the app database after checking the schema version on the
    ''' helper connection. Every failure path ends the process rather than returning with partial
    ''' settings.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            ' The version comes from dbHelper, while the settings row is read through dbApp.
            Dim curVersion As Integer = New Microsoft.Data.Sqlite.SqliteCommand("PRAGMA user_version", dbHelper).ExecuteScalar()

            ' Below version 4 the helper is started with "-first-run" and End stops this process
            ' at once, so the Return after it is never reached.
            If curVersion < 4 Then
                'Call Helper To Version Up
                Process.Start(AppDomain.CurrentDomain.BaseDirectory & "\ServiceHub.Helper.exe", "-first-run")
                End ' Close app so nothing can load until after the helper is done
                Return
            End If

            ' Load data
            Dim command = New Microsoft.Data.Sqlite.SqliteCommand("SELECT value from settings where key = 'settings'", dbApp)
            ' TryCast yields Nothing when there is no row or the stored value is not a string.
            Dim result As String = TryCast(command.ExecuteScalar(), String)

            ' A missing row and an empty value both lead to ResetSettings, which writes and loads
            ' the defaults.
            If result Is Nothing Then
                ResetSettings()
            ElseIf result = "" Then
                ResetSettings()
            Else
                Dim input As String = result

                ' Values starting with "CTB" carry a two-digit key in characters 3 and 4. The
                ' payload starts at index 5 and is passed with that key to the call below before
                ' JSON parsing. Values without the prefix are parsed directly.
                If input.StartsWith("CTB") Then
                    Dim keyIdentifier As Integer = Integer.Parse(input.Substring(3, 2))
                    input = DeobfuscateString(input.Substring(5), keyIdentifier)
                End If

                ' The current settings object serves as the type template, and the parsed result
                ' replaces it.
                settings = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(input, settings)
            End If
        Catch ex As Exception
            ' Any exception, including a bad key or invalid JSON, is logged, shown to the user,
            ' and followed by End.
            WriteError(ex)
            MsgBox("The database where your settings are stored is locked and can't be read. Try opening ZenriDex Blocker in a few seconds.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error Reading Database")
            End ' End app because the service will probably shut it down as well if it doesn't find the settings
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the stored settings with built-in defaults: a single disabled "Distractions" block
    ''' plus the default app settings. It then reloads them so the in-memory object matches the
    ''' stored row.
    ''' </summary>
    Private Sub ResetSettings()
        Try
            ' Load defaults
            Dim defaultSettings As String = "{""blocks"":{""Distractions"":{""enabled"":""false"",""autostart"":""none"",""type"":""continuous"",""timer"":"""",""startTime"":"""",""lock"":""none"",""lockUnblock"":""true"",""restartUnblock"":""true"",""break"":""none"",""password"":"""",""randomTextLength"":"""",""window"":"""",""users"":""all"",""web"":[""bsky.app"",""chess.com"",""dailymotion.com"",""discord.com"",""disneyplus.com"",""facebook.com"",""fandom.com"",""imgur.com"",""instagram.com"",""netflix.com"",""pinterest.com"",""primevideo.com"",""reddit.com"",""roblox.com"",""tiktok.com"",""tumblr.com"",""twitch.tv"",""whatsapp.com"",""x.com"",""youtube.com""],""exceptions"":[""file://*.*""],""apps"":[],""schedule"":[],""customUsers"":[]}},""settings"":{""show24hour"":""false"",""weekStart"":""sunday"",""theme"":""system"",""closeToTray"":""true"",""openStartup"":""false"",""showExtensionWarning"":""true"",""blockAllowance"":""false"",""showNoLockSet"":""true"",""showNoSchedule"":""true"",""showAutostart"":""false"",""showEditBreakSchedule"":""true"",""openStartupTray"":""true"",""notifyDone"":""true"",""notifyStart"":""true"",""notifyEnd"":""true"",""notifyBreak"":""true"",""notifyAllowance"":""true"",""notifyBlock"":""true"",""notifyWarning"":""true"",""notifyWarningPeriod"":""2"",""notifyWarningAllowance"":""true"",""notifyAllowancePeriod"":""2"",""notifyIntense"":""false"",""notifyDoneRange"":""true"",""notifyDoneDelay"":""true"",""notifyDelayStart"":""true"",""notifyBreakEnd"":""true"",""notifyAutostart"":""true"",""notifyWarningAutostart"":""true"",""notifyWarningAutostartPeriod"":""2"",""blockMode"":""exit"",""frozenTurkeyMode"":""false"",""blockCharity"":""false"",""blockSplit"":""false"",""blockUnsupported"":""false"",""blockInstaller"":""false"",""blockTaskManager"":""false"",""blockTaskManagerChrome"":""false"",""blockTimeChange"":""false"",""blockUserChange"":""false"",""blockEmbedded"":""false"",""blockInactive"":""false"",""forceAllowFile"":""false"",""extensionGracePeriod"":""60"",""password"":"""",""passwordStrict"":""blocks,stats,settings"",""statsEnabled"":""true"",""statsEnabledIncognito"":""true"",""statsStrict"":""false""},""additional"":{""paused"":""false"",""proStatus"":""free"",""trialEnd"":"""",""updateAvailable"":""false"",""browserList"":"""",""forceExtensionInstall"":""false"",""scheduleShowAll"":""false"",""blocksOrder"":""az"",""win10"":[],""users"":[]}}"

            ' INSERT OR REPLACE overwrites an existing 'settings' row instead of failing on the
            ' duplicate key.
            Dim insertCommand = New Microsoft.Data.Sqlite.SqliteCommand("INSERT OR REPLACE INTO settings (key, value) VALUES ('settings', @settings)", dbApp)
            insertCommand.Parameters.Add(New Microsoft.Data.Sqlite.SqliteParameter("@settings", defaultSettings))
            insertCommand.ExecuteNonQuery()

            ' Load data
            Dim command = New Microsoft.Data.Sqlite.SqliteCommand("SELECT value from settings where key = 'settings'", dbApp)
            ' The row is read back rather than parsing defaultSettings directly, so memory holds
            ' what the database holds.
            Dim result As String = TryCast(command.ExecuteScalar(), String)

            ' A missing or empty read-back leaves the settings object unchanged and raises no
            ' error.
            If result Is Nothing Then
            ElseIf result = "" Then
            Else
                ' The defaults are stored as plain JSON without the "CTB" prefix, which
                ' LoadSettings accepts as is.
                settings = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(result, settings)
            End If
        Catch ex As Exception
            ' As in LoadSettings, a failure is logged, reported to the user, and ends the process.
            WriteError(ex)
            MsgBox("Your settings could not be reset. Try opening ZenriDex Blocker in a few seconds.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error Resetting Settings")
            End
        End Try
    End Sub

    ''' <summary>
    ''' Sets ignoreFirefoxPrivateBrowsing to True when Firefox policy has DisablePrivateBrowsing
    ''' equal to 1 under the machine hive or the user hive; otherwise it sets False. The machine
    ''' hive is checked first, and the first match returns.
    ''' </summary>
    Private Sub SetFirefoxPrivateBrowsing()
        Try
            ' The key is fetched again for each test, so it is opened up to three times per hive.
            If GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox") IsNot Nothing Then
                If GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox").GetValue("DisablePrivateBrowsing") IsNot Nothing Then
                    ' CInt throws on a value that cannot be converted. That is caught, and the
                    ' check moves on to the user hive.
                    If CInt(GetLMRegistryKey("SOFTWARE\Policies\Mozilla\Firefox").GetValue("DisablePrivateBrowsing")) = 1 Then
                        ignoreFirefoxPrivateBrowsing = True
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' A separate Try keeps an error on the machine side from skipping the user-side check.
        Try
            If GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox", False) IsNot Nothing Then
                If GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox", False).GetValue("DisablePrivateBrowsing") IsNot Nothing Then
                    If CInt(GetCURegistryKey("SOFTWARE\Policies\Mozilla\Firefox", False).GetValue("DisablePrivateBrowsing")) = 1 Then
                        ignoreFirefoxPrivateBrowsing = True
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        ' This line is reached only when neither hive gave a value of 1, including when both
        ' checks threw.
        ignoreFirefoxPrivateBrowsing = False
    End Sub

End Class
