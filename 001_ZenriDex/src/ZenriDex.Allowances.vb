' Rebuilds the shared allowances map from scratch on each call by walking the blocks in settings.
' Only enabled blocks that apply to the current Windows user are considered, and only while they
' are active now. A block counts as active either because it is continuous or because one of its
' schedules covers this moment. For each active block, its break rule picks a counting window, and
' that window is passed to GetSecondsSpentOn or GetSessionsFor. The time or sessions still left
' are then stored under the block's key as an invariant-culture string, so settings must be loaded
' before this runs.
Imports System.Globalization

Partial Public Class ZenriDex
    Inherits Form

    '  then all applicable allowance :
    '      if allowance: count time spent from start of period or schedule to now
    '      if reward: 1) count time spent from start of period or schedule to now
    '                 2) count time frozen turkey was blocked
    Public Sub CalculateAllowances()
        ' Any exception from malformed settings text ends the whole pass silently, and blocks
        ' already added before the failure stay in allowances while later ones are missing.
        Try
            ' A new dictionary replaces the previous map, so blocks that are no longer active drop
            ' out. With settings Nothing the map is simply left empty.
            allowances = New Dictionary(Of String, String)
            If settings IsNot Nothing Then
                For Each thisBlock In settings.Blocks
                    ' Enabled is compared as the literal string "true", so any other text,
                    ' including "True", skips the block.
                    If (thisBlock.Value.Enabled = "true") Then 'block on
                        ' "all" applies to everyone, "custom" applies only to users listed in
                        ' CustomUsers, and "allcustom" applies to everyone except those listed.
                        ' Any other Users value skips the block.
                        If (thisBlock.Value.Users = "all") OrElse (thisBlock.Value.Users = "custom" AndAlso thisBlock.Value.CustomUsers.Contains(Environment.UserName)) OrElse (thisBlock.Value.Users = "allcustom" AndAlso Not thisBlock.Value.CustomUsers.Contains(Environment.UserName)) Then 'block active
                            Dim blockActive As Boolean = False
                            ' "none" is the default break, and it matches none of the branches
                            ' below, so an active block with no break adds no entry.
                            Dim currentBreak As String = "none"

                            'check if block has been manually activated
                            Dim parse() As String = Tools.Split(thisBlock.Value.StartTime, New String() {","})
                            ' StartTime is read as year,month,day,hour,minute with seconds zeroed.
                            ' Fewer than five parts or non-numeric text throws into the catch. The
                            ' value is the activation moment that later windows are clamped to.
                            Dim activatedTime As Date = New DateTime(Integer.Parse(parse(0)), Integer.Parse(parse(1)), Integer.Parse(parse(2)), Integer.Parse(parse(3)), Integer.Parse(parse(4)), 0, 0)
                            ' CDate(Nothing) is Date.MinValue, and it serves as the marker for
                            ' "not inside a schedule". It stays that way for continuous blocks.
                            Dim scheduledStartTime As Date = CDate(Nothing)
                            Dim scheduledEndTime As Date = CDate(Nothing)

                            ' Continuous blocks are always active and use the block-level Break.
                            ' Scheduled blocks take their break from whichever schedule entry
                            ' matches.
                            If thisBlock.Value.Type = "continuous" Then 'manually on; a start time is defined
                                blockActive = True
                                currentBreak = thisBlock.Value.Break
                            Else
                                ' The first entry whose weekday and time range contain now wins,
                                ' through Exit For, so overlapping schedules resolve in list
                                ' order.
                                For Each thisSchedule In thisBlock.Value.Schedule
                                    Dim scheduleStartParts() As String = Tools.Split(thisSchedule.StartTime, New String() {","})
                                    Dim scheduleEndParts() As String = Tools.Split(thisSchedule.EndTime, New String() {","})
                                    'check day
                                    If Integer.Parse(scheduleStartParts(0)) = DateAndTime.Now.DayOfWeek Then
                                        ' Schedule StartTime is day,hour,minute, with the day
                                        ' compared to today's DayOfWeek where Sunday is 0. Only
                                        ' the hour and minute of EndTime are used.
                                        Dim scheduleEndHour As Integer = Integer.Parse(scheduleEndParts(1))
                                        Dim scheduleEndMinute As Integer = Integer.Parse(scheduleEndParts(2))
                                        'check start time
                                        Dim scheduledBlockStart As Date = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, Integer.Parse(scheduleStartParts(1)), Integer.Parse(scheduleStartParts(2)), 0, 0)
                                        Dim scheduledBlockEnd As DateTime = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, scheduleEndHour, scheduleEndMinute, 0, 0)
                                        ' An end of 00:00 would otherwise fall before the start on
                                        ' the same date. Moving it to the next midnight makes a
                                        ' window such as 20:00 to 00:00 match until the day ends.
                                        If scheduleEndHour = 0 AndAlso scheduleEndMinute = 0 Then
                                            scheduledBlockEnd = scheduledBlockEnd.AddDays(1) 'schedule ends at midnight
                                        End If
                                        ' The start is inclusive and the end exclusive, so at
                                        ' exactly the end minute the block is no longer active.
                                        If scheduledBlockStart <= DateAndTime.Now AndAlso DateAndTime.Now < scheduledBlockEnd Then
                                            blockActive = True
                                            currentBreak = thisSchedule.Break
                                            scheduledStartTime = scheduledBlockStart
                                            scheduledEndTime = scheduledBlockEnd
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If

                            If blockActive Then
                                ' These defaults hold only when a period branch below does not
                                ' match any known period keyword.
                                Dim countFrom As Date = activatedTime
                                Dim countUntil As Date = DateAndTime.Now
                                ' The allowance break text after the prefix is
                                ' duration,unit,period,weekday,hour,minute, and indexes 0 to 5
                                ' must exist or the catch is hit.
                                If currentBreak.StartsWith("allowance,") Then 'allowance: tracks time spent ever since the start condition was met
                                    Dim breakParts() As String = Tools.Split(currentBreak.Substring(currentBreak.IndexOf(",") + 1), New String() {","})
                                    Dim allowanceDuration As String = breakParts(0)
                                    Dim allowanceDurationUnit As String = breakParts(1) '(m)inutes or (h)ours; convert the latter to minutes
                                    Dim periodOfTime As String = breakParts(2)
                                    Dim dayOfWeek As String = breakParts(3)
                                    Dim customPeriodStartHour As String = breakParts(4)
                                    Dim customPeriodStartMinute As String = breakParts(5)

                                    Dim allowanceDurationInt As Integer = 0
                                    Dim customPeriodDurationInt As Integer = 0
                                    ' Unparsable numbers fall back to 0 through TryParse. A zero
                                    ' duration yields a zero allowance, and a non-numeric period
                                    ' falls through to the named periods.
                                    Integer.TryParse(allowanceDuration, allowanceDurationInt)
                                    Integer.TryParse(periodOfTime, customPeriodDurationInt)

                                    ' Hours are normalised to minutes. For example, "2,h" becomes
                                    ' 120 minutes, which is 7200 seconds before usage is
                                    ' subtracted.
                                    If allowanceDurationUnit = "h" Then
                                        allowanceDurationInt = allowanceDurationInt * 60
                                    End If

                                    ' A numeric period is a rolling window. For "90", counting
                                    ' starts 90 minutes ago, but never before the schedule start
                                    ' when inside a schedule, or before activation otherwise.
                                    If customPeriodDurationInt > 0 Then 'custom periods are in minutes
                                        countFrom = DateAndTime.Now.AddMinutes(-customPeriodDurationInt)
                                        If scheduledStartTime <> CDate(Nothing) Then
                                            If countFrom < scheduledStartTime Then countFrom = scheduledStartTime
                                        Else
                                            If countFrom < activatedTime Then countFrom = activatedTime
                                        End If
                                        countUntil = DateAndTime.Now
                                    Else
                                        If periodOfTime = "day" Then
                                            Dim customPeriodHour As Integer = 0
                                            Dim customPeriodMinute As Integer = 0
                                            Integer.TryParse(customPeriodStartHour, customPeriodHour)
                                            Integer.TryParse(customPeriodStartMinute, customPeriodMinute)
                                            countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, customPeriodHour, customPeriodMinute, 0, 0)
                                            ' When the daily reset time has not been reached yet
                                            ' today, the period began at that time yesterday. For
                                            ' example, with a 06:00 reset at 03:00, the window
                                            ' starts at 06:00 the previous day.
                                            If countFrom > DateAndTime.Now Then countFrom = countFrom.AddDays(-1)

                                            If countFrom < activatedTime Then countFrom = activatedTime
                                            countUntil = DateAndTime.Now
                                        ElseIf periodOfTime = "week" Then
                                            Dim customPeriodDayOfTheWeek As Integer = 0
                                            Dim customPeriodHour As Integer = 0
                                            Dim customPeriodMinute As Integer = 0
                                            Integer.TryParse(dayOfWeek, customPeriodDayOfTheWeek)
                                            Integer.TryParse(customPeriodStartHour, customPeriodHour)
                                            Integer.TryParse(customPeriodStartMinute, customPeriodMinute)

                                            Dim localDayOfWeek As Integer = DateAndTime.Now.DayOfWeek
                                            ' This counts the days back to the most recent reset
                                            ' weekday. On Wednesday (3) with a Monday (1) reset,
                                            ' (7+2) mod 7 = 2, and with a Friday (5) reset, (7-2)
                                            ' mod 7 = 5.
                                            Dim daysGoneBy As Integer = (7 + (localDayOfWeek - customPeriodDayOfTheWeek)) Mod 7 'sunday is 0
                                            'if customPeriodDayOfTheWeek is today but the time period is not over
                                            If daysGoneBy = 0 AndAlso New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, customPeriodHour, customPeriodMinute, 0, 0) > DateAndTime.Now Then
                                                ' On the reset weekday before the reset time, the
                                                ' current week actually started seven days ago.
                                                daysGoneBy = 7
                                            End If

                                            ' The window starts at the reset weekday's midnight
                                            ' plus the reset hour and minute, and is again clamped
                                            ' to the activation time.
                                            countFrom = DateAndTime.Now.AddDays(-daysGoneBy).Date.AddHours(customPeriodHour).AddMinutes(customPeriodMinute)
                                            If countFrom < activatedTime Then countFrom = activatedTime
                                            countUntil = DateAndTime.Now
                                        ElseIf periodOfTime = "month" Then
                                            ' Monthly windows start at midnight on the 1st of the
                                            ' current month.
                                            countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, 1, 0, 0, 0, 0)
                                            If countFrom < activatedTime Then countFrom = activatedTime
                                            countUntil = DateAndTime.Now
                                        ElseIf periodOfTime = "schedule" Then
                                            ' The "schedule" period counts from the matched
                                            ' schedule's start, so usage resets with each
                                            ' scheduled session.
                                            countFrom = scheduledStartTime
                                            countUntil = DateAndTime.Now
                                        End If
                                    End If

                                    ' The allowance in seconds is minutes times 60 minus the
                                    ' seconds already spent in the window. With 30 minutes and 600
                                    ' seconds used, 1800 minus 600 leaves 1200.
                                    Dim totalAllowance As Integer = allowanceDurationInt * 60 - GetSecondsSpentOn(thisBlock.Key, thisBlock.Value.Users, countFrom, countUntil)
                                    ' Overspending is reported as 0 rather than as a negative
                                    ' value.
                                    If totalAllowance < 0 Then totalAllowance = 0
                                    allowances.Add(thisBlock.Key, totalAllowance.ToString(CultureInfo.InvariantCulture))
                                ElseIf currentBreak.StartsWith("reward,") Then 'reward: tracks the use of FT within a time period
                                    ' The reward break text after the prefix is
                                    ' rewardMinutes,earnedMinutes,period,weekday,hour,minute.
                                    Dim breakParts() As String = Tools.Split(currentBreak.Substring(currentBreak.IndexOf(",") + 1), New String() {","})
                                    Dim rewardDuration As String = breakParts(0)
                                    Dim frozenTurkeyDuration As String = breakParts(1)
                                    Dim periodOfTime As String = breakParts(2)

                                    Dim dayOfWeek As String = breakParts(3) '(w)eek with a custom day
                                    Dim customPeriodStartHour As String = breakParts(4)
                                    Dim customPeriodStartMinute As String = breakParts(5)

                                    Dim rewardDurationInt As Integer = 0
                                    Dim frozenTurkeyDurationInt As Integer = 0
                                    Integer.TryParse(rewardDuration, rewardDurationInt)
                                    Integer.TryParse(frozenTurkeyDuration, frozenTurkeyDurationInt)

                                    ' These period rules repeat the allowance ones, except that
                                    ' there is no rolling-minutes or "schedule" option here.
                                    If periodOfTime = "day" Then
                                        Dim customPeriodHour As Integer = 0
                                        Dim customPeriodMinute As Integer = 0
                                        Integer.TryParse(customPeriodStartHour, customPeriodHour)
                                        Integer.TryParse(customPeriodStartMinute, customPeriodMinute)
                                        countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, customPeriodHour, customPeriodMinute, 0, 0)
                                        If countFrom > DateAndTime.Now Then countFrom = countFrom.AddDays(-1)

                                        If countFrom < activatedTime Then countFrom = activatedTime
                                        countUntil = DateAndTime.Now
                                    ElseIf periodOfTime = "week" Then
                                        Dim customPeriodDayOfTheWeek As Integer = 0
                                        Dim customPeriodHour As Integer = 0
                                        Dim customPeriodMinute As Integer = 0
                                        Integer.TryParse(dayOfWeek, customPeriodDayOfTheWeek)
                                        Integer.TryParse(customPeriodStartHour, customPeriodHour)
                                        Integer.TryParse(customPeriodStartMinute, customPeriodMinute)

                                        Dim localDayOfWeek As Integer = DateAndTime.Now.DayOfWeek
                                        Dim daysGoneBy As Integer = (7 + (localDayOfWeek - customPeriodDayOfTheWeek)) Mod 7 'sunday is 0
                                        'if customPeriodDayOfTheWeek is today but the time period is not over
                                        If daysGoneBy = 0 AndAlso New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, customPeriodHour, customPeriodMinute, 0, 0) > DateAndTime.Now Then
                                            daysGoneBy = 7
                                        End If

                                        countFrom = DateAndTime.Now.AddDays(-daysGoneBy).Date.AddHours(customPeriodHour).AddMinutes(customPeriodMinute)
                                        If countFrom < activatedTime Then countFrom = activatedTime
                                        countUntil = DateAndTime.Now
                                    ElseIf periodOfTime = "month" Then
                                        countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, 1, 0, 0, 0, 0)
                                        If countFrom < activatedTime Then countFrom = activatedTime
                                        countUntil = DateAndTime.Now
                                    End If
                                    ' For scheduled blocks, the schedule start overrides any
                                    ' period window chosen above.
                                    If thisBlock.Value.Type = "scheduled" Then
                                        countFrom = scheduledStartTime
                                        countUntil = DateAndTime.Now
                                    End If

                                    Dim frozenTurkeyCheck As Integer = 0
                                    'special reward
                                    If thisBlock.Key = "Frozen Turkey" OrElse thisBlock.Key.StartsWith("Frozen Turkey,") Then
                                        ' For the "Frozen Turkey" block itself, the earning time
                                        ' is the part of the window not spent on that block,
                                        ' measured as window length minus its own usage.
                                        frozenTurkeyCheck = CInt((countUntil - countFrom).TotalSeconds - GetSecondsSpentOn("Frozen Turkey", thisBlock.Value.Users, countFrom, countUntil))
                                    Else : frozenTurkeyCheck = GetSecondsSpentOn("Frozen Turkey", thisBlock.Value.Users, countFrom, countUntil) 'for all other reward blocks, regardless of app or website
                                    End If

                                    ' Time already spent on this block counts against both what
                                    ' has been earned and what is still available.
                                    Dim currentBlockCheck As Integer = GetSecondsSpentOn(thisBlock.Key, thisBlock.Value.Users, countFrom, countUntil)
                                    ' Each full rewardMinutes of earning time, after subtracting
                                    ' this block's use, grants earnedMinutes. With 30 and 10, and
                                    ' 4000 seconds earned minus 200 used, 3800/1800 floors to 2,
                                    ' giving 1200 seconds.
                                    Dim rewardTotal As Integer = Convert.ToInt32(Math.Floor(Math.Max(0, frozenTurkeyCheck - currentBlockCheck) / (rewardDurationInt * 60)) * frozenTurkeyDurationInt * 60)

                                    Dim totalAllowance As Integer = 0
                                    ' A positive result means unused reward remains. In the
                                    ' example, 1200 minus 200 is 1000 seconds, which rounds up to
                                    ' 1020.
                                    If rewardTotal > currentBlockCheck Then
                                        totalAllowance = rewardTotal - currentBlockCheck
                                        totalAllowance = Convert.ToInt32(Math.Ceiling(totalAllowance / 60) * 60) 'round to up nearest minute instead of returning seconds
                                    Else
                                        ' When nothing is left, the result becomes negative,
                                        ' showing how much more earning time unlocks the next
                                        ' reward.
                                        Dim nextReward As Double = (Math.Floor(currentBlockCheck / (frozenTurkeyDurationInt * 60)) + 1) * (rewardDurationInt * 60)
                                        ' With 1000 seconds earned, 700 used and 30/10 minutes,
                                        ' the next reward is (floor(700/600)+1)*1800 = 3600. That
                                        ' gives -(3600-300) = -3300, which floors to a whole
                                        ' minute of -3300.
                                        totalAllowance = CInt(-(nextReward - Math.Max(0, frozenTurkeyCheck - currentBlockCheck)))
                                        totalAllowance = Convert.ToInt32(Math.Floor(totalAllowance / 60) * 60)
                                    End If

                                    allowances.Add(thisBlock.Key, totalAllowance.ToString(CultureInfo.InvariantCulture))
                                ElseIf currentBreak.StartsWith("sessions,") Then
                                    ' The sessions break text after the prefix is
                                    ' count,period,minutesBetween,weekday,hour,minute. The period
                                    ' may be a minute count or a named period, as in the allowance
                                    ' branch.
                                    Dim breakParts() As String = Tools.Split(currentBreak.Substring(currentBreak.IndexOf(",") + 1), New String() {","})
                                    Dim numAllowed As String = breakParts(0)
                                    Dim periodOfTime As String = breakParts(1)
                                    Dim minutesBetween As String = breakParts(2)

                                    Dim dayOfWeek As String = breakParts(3) '(w)eek with a custom day
                                    Dim customPeriodStartHour As String = breakParts(4)
                                    Dim customPeriodStartMinute As String = breakParts(5)

                                    Dim numAllowedInt As Integer = 0
                                    Dim customPeriodDurationInt As Integer = 0
                                    Dim minutesBetweenInt As Integer = 0
                                    Integer.TryParse(numAllowed, numAllowedInt)
                                    Integer.TryParse(periodOfTime, customPeriodDurationInt)
                                    Integer.TryParse(minutesBetween, minutesBetweenInt)

                                    ' Window selection here follows exactly the same rules as the
                                    ' allowance branch above.
                                    If customPeriodDurationInt > 0 Then 'custom periods are in minutes
                                        countFrom = DateAndTime.Now.AddMinutes(-customPeriodDurationInt)
                                        If scheduledStartTime <> CDate(Nothing) Then
                                            If countFrom < scheduledStartTime Then countFrom = scheduledStartTime
                                        Else
                                            If countFrom < activatedTime Then countFrom = activatedTime
                                        End If
                                        countUntil = DateAndTime.Now
                                    Else
                                        If periodOfTime = "day" Then
                                            Dim customPeriodHour As Integer = 0
                                            Dim customPeriodMinute As Integer = 0
                                            Integer.TryParse(customPeriodStartHour, customPeriodHour)
                                            Integer.TryParse(customPeriodStartMinute, customPeriodMinute)
                                            countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, customPeriodHour, customPeriodMinute, 0, 0)
                                            If countFrom > DateAndTime.Now Then countFrom = countFrom.AddDays(-1)

                                            If countFrom < activatedTime Then countFrom = activatedTime
                                            countUntil = DateAndTime.Now
                                        ElseIf periodOfTime = "week" Then
                                            Dim customPeriodDayOfTheWeek As Integer = 0
                                            Dim customPeriodHour As Integer = 0
                                            Dim customPeriodMinute As Integer = 0
                                            Integer.TryParse(dayOfWeek, customPeriodDayOfTheWeek)
                                            Integer.TryParse(customPeriodStartHour, customPeriodHour)
                                            Integer.TryParse(customPeriodStartMinute, customPeriodMinute)

                                            Dim localDayOfWeek As Integer = DateAndTime.Now.DayOfWeek
                                            Dim daysGoneBy As Integer = (7 + (localDayOfWeek - customPeriodDayOfTheWeek)) Mod 7 'sunday is 0
                                            'if customPeriodDayOfTheWeek is today but the time period is not over
                                            If daysGoneBy = 0 AndAlso New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, customPeriodHour, customPeriodMinute, 0, 0) > DateAndTime.Now Then
                                                daysGoneBy = 7
                                            End If

                                            countFrom = DateAndTime.Now.AddDays(-daysGoneBy).Date.AddHours(customPeriodHour).AddMinutes(customPeriodMinute)
                                            If countFrom < activatedTime Then countFrom = activatedTime
                                            countUntil = DateAndTime.Now
                                        ElseIf periodOfTime = "month" Then
                                            countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, 1, 0, 0, 0, 0)
                                            If countFrom < activatedTime Then countFrom = activatedTime
                                            countUntil = DateAndTime.Now
                                        ElseIf periodOfTime = "schedule" Then
                                            countFrom = scheduledStartTime
                                            countUntil = DateAndTime.Now
                                        End If
                                    End If

                                    ' This entry stores a count of sessions left rather than
                                    ' seconds. minutesBetween is passed on to GetSessionsFor along
                                    ' with the window.
                                    Dim totalAllowance As Integer = numAllowedInt - GetSessionsFor(thisBlock.Key, countFrom, countUntil, minutesBetweenInt)
                                    If totalAllowance < 0 Then totalAllowance = 0
                                    allowances.Add(thisBlock.Key, totalAllowance.ToString(CultureInfo.InvariantCulture))
                                ElseIf currentBreak <> "none" AndAlso Not currentBreak.Contains(",") Then 'typical
                                    ' A break without commas is a plain number of minutes allowed
                                    ' in the window.
                                    If thisBlock.Value.Type = "continuous" Then
                                        'for continuous blocks, they can keep re-setting their allowances every midnight
                                        countFrom = activatedTime
                                        ' Continuous blocks count from the later of activation
                                        ' time and today's midnight, so their minutes renew each
                                        ' day.
                                        If Date.Compare(activatedTime, New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, 0, 0, 0, 0)) < 0 Then
                                            countFrom = New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day, 0, 0, 0, 0)
                                        End If
                                        countUntil = DateAndTime.Now
                                    Else
                                        ' Scheduled blocks count over the whole matched schedule
                                        ' range, even though its end lies in the future.
                                        countFrom = scheduledStartTime
                                        countUntil = scheduledEndTime
                                    End If
                                    ' Integer.Parse is used here without TryParse, so a
                                    ' non-numeric break throws into the catch. For "45" with 600
                                    ' seconds used, 2700 minus 600 leaves 2100.
                                    Dim todayTime As Integer = Convert.ToInt32(Math.Floor(CDec(Integer.Parse(currentBreak) * 60 - GetSecondsSpentOn(thisBlock.Key, thisBlock.Value.Users, countFrom, countUntil))))
                                    ' As with allowances, overuse is clamped to 0 seconds left.
                                    If todayTime < 0 Then todayTime = 0
                                    allowances.Add(thisBlock.Key, todayTime.ToString(CultureInfo.InvariantCulture))
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
