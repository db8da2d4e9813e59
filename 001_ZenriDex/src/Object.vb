''' <summary>
''' Plain data holders whose properties are all strings, including the enabled and locked flags,
''' which default to the text "false". ListObjectHelper keeps a named list of web, apps, win10 and
''' exceptions entries. TimerObjectHelper and ScheduleObjectHelper each link a start time, an end
''' time and a break value to a list through listName.
''' </summary>
Public Class ListObjectHelper
    Public Property listName As String = "New List"
    Public Property web As String() = New String() {}
    Public Property apps As String() = New String() {}
    Public Property win10 As String() = New String() {}
    Public Property exceptions As String() = New String() {}
End Class
Public Class TimerObjectHelper
    Public Property listName As String = "New List"
    Public Property startTime As String = ""
    Public Property endTime As String = ""
    Public Property enabled As String = "false"
    Public Property locked As String = "false"
    Public Property break As String = "none"
End Class
Public Class ScheduleObjectHelper
    Public Property id As String = "0"
    Public Property startTime As String = ""
    Public Property endTime As String = ""
    Public Property listName As String = "New List"
    Public Property break As String = "none"
End Class
