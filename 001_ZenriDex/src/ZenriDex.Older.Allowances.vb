Imports System.CodeDom.Compiler
Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports ZenriDex.Second_Window
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Newtonsoft.Json

Partial Public Class ZenriDex
    Inherits Form

    ''' <summary>
    ''' Replaces the allowance map before reading anything. Then, for each enabled block that
    ''' applies to the current Windows user and is active right now, it picks a usage window from
    ''' the break's reset rule and subtracts recorded usage from the budget. Any exception ends the
    ''' whole pass silently and keeps whatever entries were added before it.
    ''' </summary>
    Public Sub CalculateAllowances()
        Try
            allowances = New Dictionary(Of String, String)
            If Not settings Is Nothing Then
                For Each entry As KeyValuePair(Of String, Block) In settings.Blocks
                    ' Enabled is compared as the exact text "true", so any other spelling counts
                    ' as disabled.
                    If entry.Value.Enabled = "true" Then

                        ' "all" covers every user, "custom" covers only users listed in
                        ' CustomUsers, and "allcustom" covers everyone except those listed. Any
                        ' other Users value skips the block.
                        If entry.Value.Users = "all" OrElse (entry.Value.Users = "custom" AndAlso entry.Value.CustomUsers.Contains(Environment.UserName)) OrElse (entry.Value.Users = "allcustom" AndAlso Not entry.Value.CustomUsers.Contains(Environment.UserName)) Then


                            ' break keeps "none" unless a continuous block or a matching schedule
                            ' slot supplies one, so inactive blocks never get a map entry.
                            Dim isNow As Boolean = False
                            Dim break As String = "none"
                            ' StartTime holds year, month, day, hour and minute as comma-separated
                            ' fields. Malformed fields make Parse or the Date constructor throw,
                            ' and that ends the whole pass through the outer Catch.
                            Dim blockBaseStart() As String = Tools.Split(entry.Value.StartTime, ",")
                            Dim blockBaseStartTime As DateTime = New Date(Integer.Parse(blockBaseStart(0)), Integer.Parse(blockBaseStart(1)), Integer.Parse(blockBaseStart(2)), Integer.Parse(blockBaseStart(3)), Integer.Parse(blockBaseStart(4)), 0)


                            ' These stay at the default Date unless a schedule slot covers the
                            ' current time. Later tests of startDate <> Nothing rely on this to
                            ' tell whether a slot was found.
                            Dim startDate As New Date
                            Dim endDate As New Date
                            ' Continuous blocks are always active and take their break setting
                            ' from the block itself.
                            If entry.Value.Type = "continuous" Then
                                isNow = True
                                break = entry.Value.Break
                            Else
                                ' Only the first slot whose weekday matches today and whose time
                                ' range contains now is used.
                                For Each t As Schedule In entry.Value.Schedule
                                    Dim scheduleStart() As String = Tools.Split(t.StartTime, ",")
                                    Dim scheduleEnd() As String = Tools.Split(t.EndTime, ",")

                                    ' Field 0 of the slot start is compared with the numeric
                                    ' DayOfWeek, where Sunday is 0. Only hour and minute are read
                                    ' from the end, at fields 1 and 2.
                                    If Integer.Parse(scheduleStart(0)) = Now.DayOfWeek Then

                                        Dim endHour As Integer = Integer.Parse(scheduleEnd(1))
                                        Dim endMinute As Integer = Integer.Parse(scheduleEnd(2))

                                        Dim thisStartDate As New Date(Now.Year, Now.Month, Now.Day, Integer.Parse(scheduleStart(1)), Integer.Parse(scheduleStart(2)), 0)
                                        Dim thisEndDate As New Date(Now.Year, Now.Month, Now.Day, endHour, endMinute, 0)
                                        ' An end of 00:00 means midnight at the close of today.
                                        ' For example, a slot from 22:00 to 0:00 ends tomorrow at
                                        ' 00:00, so 23:15 falls inside it.
                                        If endHour = 0 AndAlso endMinute = 0 Then
                                            thisEndDate = thisEndDate.AddDays(1)
                                        End If

                                        ' The range is half-open, so a slot ending at 17:00 no
                                        ' longer counts at exactly 17:00.
                                        If thisStartDate <= Now AndAlso Now < thisEndDate Then
                                            isNow = True
                                            break = t.Break
                                            startDate = thisStartDate
                                            endDate = thisEndDate
                                            Exit For
                                        End If
                                    End If

                                Next
                            End If

                            If isNow Then


                                ' These defaults run from block start to now. A reset rule not
                                ' matched below keeps them.
                                Dim startingDate As Date = blockBaseStartTime
                                Dim endingDate As Date = Now
                                ' Each break kind is a prefix followed by six comma-separated
                                ' fields, taken from the text after the first comma. Too few
                                ' fields throw an index error that ends the pass.
                                If break.StartsWith("allowance,") Then

                                    ' The fields are amount, unit, reset, weekday, hour and
                                    ' minute.
                                    Dim allowanceTemp() As String = Tools.Split(break.Substring(break.IndexOf(",") + 1), ",")

                                    Dim allowance As String = allowanceTemp(0)
                                    Dim allowanceUnit As String = allowanceTemp(1)
                                    Dim allowanceReset As String = allowanceTemp(2)
                                    Dim weekday As String = allowanceTemp(3)
                                    Dim resetHour As String = allowanceTemp(4)
                                    Dim resetMinute As String = allowanceTemp(5)

                                    Dim allowanceMinutes As Integer = 0
                                    Dim allowanceCooldown As Integer = 0

                                    ' A field that fails to parse leaves its value at 0. A word
                                    ' reset such as "day" therefore gives a cooldown of 0 and
                                    ' falls through to the named branches.
                                    Integer.TryParse(allowance, allowanceMinutes)
                                    Integer.TryParse(allowanceReset, allowanceCooldown)

                                    ' Unit "h" converts hours to minutes, and any other unit is
                                    ' taken as minutes. For example, "2" with "h" gives 120
                                    ' minutes, which is a 7200-second budget.
                                    If allowanceUnit = "h" Then
                                        allowanceMinutes *= 60
                                    End If


                                    ' A numeric reset is a rolling window of that many minutes
                                    ' back from now. It is clamped to the current slot start when
                                    ' a slot matched, otherwise to block start. For example, reset
                                    ' 60 at 14:20 starts the window at 13:20, but at 14:00 if the
                                    ' slot began then.
                                    If allowanceCooldown > 0 Then
                                        startingDate = Now.AddMinutes(-allowanceCooldown)
                                        If startDate <> Nothing Then
                                            If startingDate < startDate Then
                                                startingDate = startDate
                                            End If
                                        ElseIf startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf allowanceReset = "day" Then
                                        Dim resetHourValue As Integer = 0
                                        Dim resetMinuteValue As Integer = 0
                                        Integer.TryParse(resetHour, resetHourValue)
                                        Integer.TryParse(resetMinute, resetMinuteValue)

                                        startingDate = New Date(Now.Year, Now.Month, Now.Day, resetHourValue, resetMinuteValue, 0)
                                        If startingDate > Now Then
                                            startingDate = startingDate.AddDays(-1)
                                        End If
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf allowanceReset = "week" Then
                                        Dim resetWeekdayValue As Integer = 0
                                        Dim resetHourValue As Integer = 0
                                        Dim resetMinuteValue As Integer = 0
                                        Integer.TryParse(weekday, resetWeekdayValue)
                                        Integer.TryParse(resetHour, resetHourValue)
                                        Integer.TryParse(resetMinute, resetMinuteValue)


                                        ' Counts days back to the configured weekday. The added 7
                                        ' keeps the operand of Mod non-negative. For example,
                                        ' weekday 1 checked on a Wednesday (3) gives (7+3-1) Mod 7
                                        ' = 2, which lands on Monday.
                                        Dim weekdayOffset As Integer = (7 + (CInt(Now.DayOfWeek) - resetWeekdayValue)) Mod 7
                                        ' On the reset weekday itself, but before the reset time,
                                        ' the window goes back a full week instead of zero days.
                                        If weekdayOffset = 0 AndAlso New Date(Now.Year, Now.Month, Now.Day, resetHourValue, resetMinuteValue, 0) > Now Then
                                            weekdayOffset = 7
                                        End If

                                        ' Date drops the current time of day before the reset hour
                                        ' and minute are added.
                                        startingDate = Now.AddDays(-weekdayOffset).Date.AddHours(resetHourValue).AddMinutes(resetMinuteValue)
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf allowanceReset = "month" Then
                                        ' Monthly windows start at midnight on the 1st, and the
                                        ' weekday and time fields are ignored.
                                        startingDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf allowanceReset = "schedule" Then
                                        ' Only the current schedule slot counts, and the block
                                        ' start clamp is not applied here.
                                        startingDate = startDate
                                        endingDate = Now
                                    End If

                                    ' The budget in seconds, minus seconds recorded for this block
                                    ' in the window, floored at 0. For example, a 120-minute
                                    ' budget with 5000 s spent leaves 2200.
                                    Dim remainingSeconds As Integer = allowanceMinutes * 60 - GetSecondsSpentOn(entry.Key, entry.Value.Users, startingDate, endingDate)
                                    If remainingSeconds < 0 Then
                                        remainingSeconds = 0
                                    End If

                                    allowances.Add(entry.Key, remainingSeconds.ToString(CultureInfo.InvariantCulture))

                                ElseIf break.StartsWith("reward,") Then


                                    ' The fields are minutes of blocking needed, minutes of reward
                                    ' earned, reset, weekday, hour and minute. There is no
                                    ' cooldown or schedule reset here.
                                    Dim rewardTemp() As String = Tools.Split(break.Substring(break.IndexOf(",") + 1), ",")

                                    Dim timeNeeded As String = rewardTemp(0)
                                    Dim timeReward As String = rewardTemp(1)
                                    Dim resetDuration As String = rewardTemp(2)
                                    Dim weekday As String = rewardTemp(3)
                                    Dim resetHour As String = rewardTemp(4)
                                    Dim resetMinute As String = rewardTemp(5)

                                    Dim timeNeededValue As Integer = 0
                                    Dim timeRewardValue As Integer = 0

                                    Integer.TryParse(timeNeeded, timeNeededValue)
                                    Integer.TryParse(timeReward, timeRewardValue)

                                    If resetDuration = "day" Then
                                        Dim resetHourValue As Integer = 0
                                        Dim resetMinuteValue As Integer = 0
                                        Integer.TryParse(resetHour, resetHourValue)
                                        Integer.TryParse(resetMinute, resetMinuteValue)

                                        startingDate = New Date(Now.Year, Now.Month, Now.Day, resetHourValue, resetMinuteValue, 0)
                                        If startingDate > Now Then
                                            startingDate = startingDate.AddDays(-1)
                                        End If
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf resetDuration = "week" Then
                                        Dim resetWeekdayValue As Integer = 0
                                        Dim resetHourValue As Integer = 0
                                        Dim resetMinuteValue As Integer = 0
                                        Integer.TryParse(weekday, resetWeekdayValue)
                                        Integer.TryParse(resetHour, resetHourValue)
                                        Integer.TryParse(resetMinute, resetMinuteValue)
                                        Dim weekdayOffset As Integer = (7 + (CInt(Now.DayOfWeek) - resetWeekdayValue)) Mod 7
                                        If weekdayOffset = 0 AndAlso New Date(Now.Year, Now.Month, Now.Day, resetHourValue, resetMinuteValue, 0) > Now Then
                                            weekdayOffset = 7
                                        End If

                                        startingDate = Now.AddDays(-weekdayOffset).Date.AddHours(resetHourValue).AddMinutes(resetMinuteValue)
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf resetDuration = "month" Then
                                        startingDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    End If

                                    ' Scheduled blocks always measure from the current slot start,
                                    ' overriding the reset window chosen above.
                                    If Me.settings.Blocks(entry.Key).Type = "scheduled" Then
                                        startingDate = startDate
                                        endingDate = Now
                                    End If



                                    Dim timeUsed As Integer = 0
                                    Dim timeSpent As Integer = 0
                                    ' timeUsed is the time credited toward rewards. For a key
                                    ' equal to "Frozen Turkey" or starting with "Frozen Turkey,",
                                    ' it is the window length minus seconds recorded under "Frozen
                                    ' Turkey". For any other key, it is those recorded seconds.
                                    If entry.Key = "Frozen Turkey" OrElse entry.Key.StartsWith("Frozen Turkey,") Then
                                        timeUsed = CInt((endingDate - startingDate).TotalSeconds - GetSecondsSpentOn("Frozen Turkey", Me.settings.Blocks.Item(entry.Key).Users, startingDate, endingDate))
                                    Else
                                        timeUsed = GetSecondsSpentOn("Frozen Turkey", Me.settings.Blocks.Item(entry.Key).Users, startingDate, endingDate)

                                    End If
                                    ' timeSpent is the seconds recorded for this block itself in
                                    ' the same window.
                                    timeSpent = GetSecondsSpentOn(entry.Key, Me.settings.Blocks.Item(entry.Key).Users, startingDate, endingDate)

                                    ' Each whole multiple of the needed minutes in credited time
                                    ' minus time spent earns the reward minutes, in seconds. For
                                    ' example, needed 30, reward 10, timeUsed 4000 and timeSpent
                                    ' 400 give floor(3600/1800) = 2, so 1200 s.
                                    Dim totalRewardTime As Integer = Convert.ToInt32(Math.Floor(Math.Max(0, timeUsed - timeSpent) / (timeNeededValue * 60)) * timeRewardValue * 60)
                                    Dim rewardTime As Integer = 0

                                    ' A positive remainder is rounded up to a whole minute.
                                    ' Continuing the example, 1200 - 400 = 800, and the ceiling of
                                    ' 800/60 gives 14, so 840 s.
                                    If totalRewardTime > timeSpent Then
                                        rewardTime = totalRewardTime - timeSpent
                                        rewardTime = Convert.ToInt32(Math.Ceiling(rewardTime / 60) * 60)


                                    Else

                                        ' Otherwise the result is negative: seconds of further
                                        ' blocking until the next reward. For example, reward 10,
                                        ' needed 30, timeSpent 700 and timeUsed 1500 give penalty
                                        ' (1+1)*1800 = 3600. That yields -(3600-800) = -2800,
                                        ' which rounds down to -2820.
                                        Dim penalty As Double = (Math.Floor(timeSpent / (timeRewardValue * 60)) + 1) * (timeNeededValue * 60)
                                        rewardTime = CInt(-(penalty - Math.Max(0, timeUsed - timeSpent)))
                                        rewardTime = Convert.ToInt32(Math.Floor(rewardTime / 60) * 60)

                                    End If

                                    ' Unlike the other kinds, a reward entry is not clamped at 0,
                                    ' so a negative value reaches the map.
                                    allowances.Add(entry.Key, rewardTime.ToString(CultureInfo.InvariantCulture))


                                ElseIf break.StartsWith("sessions,") Then


                                    ' Field 1 is either a numeric cooldown in minutes or a reset
                                    ' word ("day", "week", "month", "schedule"). Field 2 is parsed
                                    ' only as the last argument to GetSessionsFor.
                                    Dim sessionsTemp() As String = Tools.Split(break.Substring(break.IndexOf(",") + 1), ",")

                                    Dim totalSessions As String = sessionsTemp(0)
                                    Dim cooldownDuration As String = sessionsTemp(1)
                                    Dim maxSessionMinutes As String = sessionsTemp(2)
                                    Dim weekday As String = sessionsTemp(3)
                                    Dim resetHour As String = sessionsTemp(4)
                                    Dim resetMinute As String = sessionsTemp(5)

                                    Dim totalSessionsValue As Integer = 0
                                    Dim cooldownValue As Integer = 0
                                    Dim maxSessionMinutesValue As Integer = 0

                                    Integer.TryParse(totalSessions, totalSessionsValue)
                                    Integer.TryParse(cooldownDuration, cooldownValue)
                                    Integer.TryParse(maxSessionMinutes, maxSessionMinutesValue)

                                    ' This uses the same rolling-window clamp as the allowance
                                    ' cooldown. A word in field 1 parses to 0, which selects the
                                    ' branches below.
                                    If cooldownValue > 0 Then
                                        startingDate = Now.AddMinutes(-cooldownValue)
                                        If startDate <> Nothing Then
                                            If startingDate < startDate Then
                                                startingDate = startDate
                                            End If
                                        ElseIf startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If
                                        endingDate = Now
                                    ElseIf cooldownDuration = "day" Then
                                        Dim resetHourValue As Integer = 0
                                        Dim resetMinuteValue As Integer = 0
                                        Integer.TryParse(resetHour, resetHourValue)
                                        Integer.TryParse(resetMinute, resetMinuteValue)

                                        startingDate = New Date(Now.Year, Now.Month, Now.Day, resetHourValue, resetMinuteValue, 0)
                                        If startingDate > Now Then
                                            startingDate = startingDate.AddDays(-1)
                                        End If

                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf cooldownDuration = "week" Then
                                        Dim resetWeekdayValue As Integer = 0
                                        Dim resetHourValue As Integer = 0
                                        Dim resetMinuteValue As Integer = 0
                                        Integer.TryParse(weekday, resetWeekdayValue)
                                        Integer.TryParse(resetHour, resetHourValue)
                                        Integer.TryParse(resetMinute, resetMinuteValue)
                                        Dim weekdayOffset As Integer = (7 + (CInt(Now.DayOfWeek) - resetWeekdayValue)) Mod 7
                                        If weekdayOffset = 0 AndAlso New Date(Now.Year, Now.Month, Now.Day, resetHourValue, resetMinuteValue, 0) > Now Then
                                            weekdayOffset = 7
                                        End If

                                        startingDate = Now.AddDays(-weekdayOffset).Date.AddHours(resetHourValue).AddMinutes(resetMinuteValue)
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf cooldownDuration = "month" Then
                                        startingDate = New Date(Now.Year, Now.Month, 1, 0, 0, 0, 0)
                                        If startingDate < blockBaseStartTime Then
                                            startingDate = blockBaseStartTime
                                        End If

                                        endingDate = Now
                                    ElseIf cooldownDuration = "schedule" Then
                                        startingDate = startDate
                                        endingDate = Now
                                    End If

                                    ' Sessions counted by GetSessionsFor in the window are
                                    ' subtracted from the total, floored at 0. For example, 3
                                    ' allowed with 1 counted stores "1" only if two were counted,
                                    ' and "2" here.
                                    Dim remainingSessions = totalSessionsValue - GetSessionsFor(entry.Key, startingDate, endingDate, maxSessionMinutesValue)
                                    If remainingSessions < 0 Then
                                        remainingSessions = 0
                                    End If

                                    allowances.Add(entry.Key, remainingSessions.ToString(CultureInfo.InvariantCulture))

                                ElseIf break <> "none" AndAlso Not break.Contains(",") Then
                                    ' Continuous blocks count from today's midnight, or from block
                                    ' start if that is later. Scheduled blocks use the whole
                                    ' current slot, whose end can still be in the future.
                                    If entry.Value.Type = "continuous" Then
                                        startingDate = blockBaseStartTime
                                        If blockBaseStartTime < New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0) Then
                                            startingDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
                                        End If
                                        endingDate = Now
                                    Else
                                        startingDate = startDate
                                        endingDate = endDate
                                    End If


                                    ' A non-numeric break makes Integer.Parse throw, which ends
                                    ' the pass. For example, break "15" with 300 s spent leaves
                                    ' 600.
                                    Dim remainingTime As Integer = CInt(Math.Floor(CDec(Integer.Parse(break) * 60 - GetSecondsSpentOn(entry.Key, entry.Value.Users, startingDate, endingDate))))
                                    If remainingTime < 0 Then
                                        remainingTime = 0
                                    End If
                                    allowances.Add(entry.Key, remainingTime.ToString(CultureInfo.InvariantCulture))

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
