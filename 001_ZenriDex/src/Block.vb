Imports Newtonsoft.Json

''' <summary>
''' One block definition as stored in JSON. The JsonProperty names fix the keys, so renaming a
''' property keeps the file format, while changing a key string stops existing files from loading
''' that value. Flags, times and counts are all kept as plain strings and are left for callers to
''' parse. A key missing from the JSON keeps its default here: an empty string, "none" for
''' Autostart, or an empty list for the collections.
''' </summary>
Public Class Block
    'enabled
    <JsonProperty("enabled")>
    Public Property Enabled As String = ""

    'autostart
    <JsonProperty("autostart")>
    Public Property Autostart As String = "none"

    'type
    <JsonProperty("type")>
    Public Property Type As String = ""

    'timer
    <JsonProperty("timer")>
    Public Property Timer As String = ""

    'start time
    <JsonProperty("startTime")>
    Public Property StartTime As String = ""

    'pomodoro time
    <JsonProperty("pomodoroTime")>
    Public Property PomodoroTime As String = ""

    'lock
    <JsonProperty("lock")>
    Public Property Lock As String = ""

    'lock unblock
    <JsonProperty("lockUnblock")>
    Public Property LockUnblock As String = ""

    'restart unblock
    <JsonProperty("restartUnblock")>
    Public Property RestartUnblock As String = ""

    'break
    <JsonProperty("break")>
    Public Property Break As String = ""

    'password
    <JsonProperty("password")>
    Public Property Password As String = ""

    'random text length
    <JsonProperty("randomTextLength")>
    Public Property RandomTextLength As String = ""

    'window
    <JsonProperty("window")>
    Public Property Window As String = ""

    'users
    <JsonProperty("users")>
    Public Property Users As String = ""

    'web
    <JsonProperty("web")>
    Public Property Web As List(Of String) = New List(Of String)

    'exceptions
    <JsonProperty("exceptions")>
    Public Property Exceptions As List(Of String) = New List(Of String)

    'apps
    <JsonProperty("apps")>
    Public Property Apps As List(Of String) = New List(Of String)

    'schedule
    <JsonProperty("schedule")>
    Public Property Schedule As List(Of Schedule) = New List(Of Schedule)

    'custom users
    <JsonProperty("customUsers")>
    Public Property CustomUsers As List(Of String) = New List(Of String)

End Class

''' <summary>
''' One time window inside a block's Schedule list. It has its own id, start, end and break strings,
''' and these are separate from the block-level StartTime and Break even though the JSON keys match.
''' Like Block, the values are stored unparsed, and a missing key leaves an empty string.
''' </summary>
Public Class Schedule
    'id
    <JsonProperty("id")>
    Public Property Id As String = ""

    'start time
    <JsonProperty("startTime")>
    Public Property StartTime As String = ""

    'end time
    <JsonProperty("endTime")>
    Public Property EndTime As String = ""

    'break
    <JsonProperty("break")>
    Public Property Break As String = ""

End Class
