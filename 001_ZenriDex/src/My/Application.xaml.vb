Imports System.Threading.Tasks
Namespace My

    ' The following events are available for MyApplication:
    ' 
    ' Startup: Raised when the application starts, before the startup form is created.
    ' Shutdown: Raised after all application forms are closed.  This event is not raised if the application terminates abnormally.
    ' UnhandledException: Raised if the application encounters an unhandled exception.
    ' StartupNextInstance: Raised when launching a single-instance application and the application is already active. 
    ' NetworkAvailabilityChanged: Raised when the network connection is connected or disconnected.
    Partial Friend Class MyApplication
        Private firstInstanceLoaded As New TaskCompletionSource(Of Boolean)
        Public Sub SignalFirstInstanceLoaded()
            ' TrySetResult lets repeated calls pass silently; only the first completes the task.
            firstInstanceLoaded.TrySetResult(True)
        End Sub
        Private Async Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance

            ' If SignalFirstInstanceLoaded is never called, this never resumes and the arguments
            ' are dropped.
            Await firstInstanceLoaded.Task
            If MainForm IsNot Nothing Then
                   ' e.CommandLine excludes the program path, so an empty string is placed at
                   ' index 0: arguments "a b" arrive as {"", "a", "b"}.
                   CType(MainForm, ZenriDex).HandleCommandLineArguments(e.CommandLine.ToArray.Prepend("").ToArray, True)
            End If
            e.BringToForeground = False

        End Sub
    End Class
End Namespace
