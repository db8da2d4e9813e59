Imports System.Data.SQLite
Imports ZenriDex.ZenriDex

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

#Region "extensions"

    ''' <summary>
    ''' Runs the helper installer next to the executable for the given browser, passing false as the
    ''' second argument. It blocks until the installer exits, then calls StartBrowser with True
    ''' whatever the installer's exit code was.
    ''' </summary>
    Public Sub InstallBrowserExt(ByVal browser As String)
        Try
            Dim installStart As New ProcessStartInfo
            installStart.FileName = AppDomain.CurrentDomain.BaseDirectory() + "CTHostInstaller.exe"
            ' Quotes and backslashes are stripped from the browser name so it stays a single
            ' quoted argument; for example, Chrome produces "Chrome" false.
            installStart.Arguments = """" + Replace(Replace(browser, """", ""), "\", "") + """ false"
            Dim installProcess As Process = Process.Start(installStart)
            ' WaitForExit runs on the calling thread, so the form stays unresponsive until the
            ' installer finishes.
            installProcess.WaitForExit()
            installProcess.Dispose()
            StartBrowser(browser, True)
        Catch ex As OperationCanceledException
            ' A cancelled process start and a Win32Exception with native code 1223 both lead to
            ' the same administrative-rights message, without logging.
            MsgBox("Administrative rights are required to perform this action. Please close the ""Install Extensions"" dialog, click the ""Extension error"" button and try again.")
        Catch ex As ComponentModel.Win32Exception When ex.NativeErrorCode = 1223
            MsgBox("Administrative rights are required to perform this action. Please close the ""Install Extensions"" dialog, click the ""Extension error"" button and try again.")
        Catch ex As Exception
            ' Every other failure is reported to the user as the installer file being missing and
            ' is also passed to WriteError.
            MsgBox("A required file: " + AppDomain.CurrentDomain.BaseDirectory() + "CTHostInstaller.exe is missing. Please re-run the ZenriDex Blocker installer.")
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the same installer call as InstallBrowserExt but with true as the second argument, and
    ''' shows a restart warning first.
    ''' </summary>
    Public Sub RefreshBrowser(ByVal browser As String)
        Try
            Dim refreshStart As New ProcessStartInfo
            refreshStart.FileName = AppDomain.CurrentDomain.BaseDirectory() + "CTHostInstaller.exe"
            refreshStart.Arguments = """" + Replace(Replace(browser, """", ""), "\", "") + """ true"
            ' The warning appears before the process starts, so the user can save work while the
            ' box is open.
            MsgBox("A registry key required for the block to work is missing. ZenriDex Blocker will attempt to add it again." + vbCrLf + vbCrLf + "If the selected browser is currently running, it will be restarted. Please save your work before continuing.")
            Dim refreshProcess As Process = Process.Start(refreshStart)
            refreshProcess.WaitForExit()
            ' StartBrowser is called, with False, only when the installer exits with code 1. Any
            ' other exit code leaves the browser alone.
            If (refreshProcess.ExitCode = 1) Then
                StartBrowser(browser, False)
            End If
            refreshProcess.Dispose()
        Catch ex As OperationCanceledException
            MsgBox("Administrative rights are required to perform this action. Please close the ""Install Extensions"" dialog, click the ""Extension error"" button and try again.")
        Catch ex As ComponentModel.Win32Exception When ex.NativeErrorCode = 1223
            MsgBox("Administrative rights are required to perform this action. Please close the ""Install Extensions"" dialog, click the ""Extension error"" button and try again.")
        Catch ex As Exception
            MsgBox("A required file: " + AppDomain.CurrentDomain.BaseDirectory() + "CTHostInstaller.exe is missing. Please re-run the ZenriDex Blocker installer.")
            WriteError(ex)
        End Try
    End Sub

#End Region

End Class
