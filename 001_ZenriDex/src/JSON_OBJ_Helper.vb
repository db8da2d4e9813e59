Public Class SettingsObjectHelper
    ''' <summary>
    ''' Every flag is a String holding "true" or "false" rather than a Boolean, so readers must
    ''' compare text; the defaults set here apply until a caller assigns another value.
    ''' </summary>
    Public Property timerLocked As String = "true"
    Public Property scheduleLimited As String = "false"
    Public Property scheduleLocked As String = ""
    Public Property show24hour As String = "false"
    Public Property weekStartMonday As String = "false"
    Public Property notifyDone As String = "true"
    Public Property notifyWarning As String = "true"
    Public Property notifyBreak As String = "true"
    Public Property statsEnabled As String = "false"
    Public Property statsEnabledIncognito As String = "false"
    ''' <summary>
    ''' The sprint defaults are a single comma rather than an empty string.
    ''' </summary>
    Public Property sprintA As String = ","
    Public Property sprintB As String = ","
    Public Property sprintC As String = ","
    Public Property limitD As String = ""
    Public Property limitE As String = ""
    Public Property frozenTurkey As String = "false"
    Public Property password As String = ""

End Class
Public Class AdditionalObjectHelper
    ''' <summary>
    ''' Starts as an empty array, so it is not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Public Property win10 As String() = {}

End Class
