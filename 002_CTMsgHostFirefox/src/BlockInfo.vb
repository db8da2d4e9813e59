' Maps JSON block settings onto objects with Newtonsoft.Json: each BlockInfo holds its settings as
' strings plus three string lists, and BlockListInfo collects BlockInfo entries under the "blocks"
' key. The JsonProperty attributes set the JSON key names, so renaming a property does not change
' the wire format.
Imports Newtonsoft.Json

Public Class BlockInfo
    <JsonProperty("allowance")> Public Property Allowance As String = ""
    <JsonProperty("allowanceRemaining")> Public Property AllowanceRemaining As String = ""
    <JsonProperty("pomodoroPeriodRemaining")> Public Property PomodoroPeriodRemaining As String = ""
    <JsonProperty("pomodoroPeriodState")> Public Property PomodoroPeriodState As String = ""
    <JsonProperty("lock")> Public Property Lock As String = ""
    <JsonProperty("password")> Public Property Password As String = ""
    <JsonProperty("randomTextLength")> Public Property RandomTextLength As String = ""
    ''' <summary>
    ''' Unlike the other settings, which default to empty, this one defaults to the text "false",
    ''' and an absent key keeps that default.
    ''' </summary>
    <JsonProperty("scheduleShowAll")> Public Property ScheduleShowAll As String = "false"
    ''' <summary>
    ''' Each list starts empty, so an absent key leaves an empty list.
    ''' </summary>
    <JsonProperty("blockList")> Public Property BlockList As New List(Of String)
    <JsonProperty("exceptionList")> Public Property ExceptionList As New List(Of String)
    <JsonProperty("titleList")> Public Property TitleList As New List(Of String)
End Class

Public Class BlockListInfo
    ''' <summary>
    ''' Keyed by the JSON object's own member names; an absent "blocks" key leaves the dictionary
    ''' empty.
    ''' </summary>
    <JsonProperty("blocks")> Public Property Blocks As New Dictionary(Of String, BlockInfo)
End Class
