Imports System.Globalization

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    Private Sub TrayExit_Click(sender As Object, e As EventArgs) Handles trayExit.Click
        ' End stops the process at once without raising FormClosing, so resources are released
        ' here first.
        DisposeOpenObjects()
        End
    End Sub

    Private Sub ZenriDex_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close started by the user can go to tray; any other close reason releases
        ' resources.
        If e.CloseReason = CloseReason.UserClosing Then
            If settings.Options.CloseToTray = "true" Then
                ' Cancelling keeps the form alive so it can be shown again later.
                e.Cancel = True
                ignoreFirstStatusMouseMove = True
                ' Mark whether app was maximized
                If (Me.WindowState = FormWindowState.Maximized) Then
                    ' Set to normal so it doesn't appear maximized on reopen
                    Me.WindowState = FormWindowState.Normal
                    shouldReopenAppMaximized = True
                Else
                    shouldReopenAppMaximized = False
                End If
                Me.Hide()
                ' Removes the taskbar button while hidden.
                Me.ShowInTaskbar = False
            Else
                DisposeOpenObjects()
            End If
        Else
            DisposeOpenObjects()
        End If
    End Sub

    Private Sub ShowInfo()
        MsgBox("ZenriDex Blocker" & vbNewLine & "Version " & currentVersion.ToString("0.0#", CultureInfo.InvariantCulture) & vbNewLine & "https://www.blocker.example" & vbNewLine & vbNewLine & "ZenriDex Blocker temporarily blocks websites and applications to help you get work done." & vbNewLine & vbNewLine & "Copyright (c) 2025. ZenriDex Software Inc.", MsgBoxStyle.OkOnly, "About ZenriDex Blocker")
    End Sub

End Class
