Imports System.Data.SQLite
Imports System.Diagnostics
Imports System.DirectoryServices.AccountManagement
Imports System.Drawing.Drawing2D
Imports System.Net.NetworkInformation
Imports System.Runtime.Versioning
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SHDocVw
Imports System.Web

Partial Public Class ZenriDex
    Inherits Form

    Public Sub StartBrowser(browser As String, openExtInstallPage As Boolean)
        Select Case browser
            Case "msedge"
                Try
                    ' extensionUrl is the base help link shared by every edition of this browser
                    ' family. It is the prefix of the launch argument. It is also the exact text
                    ' copied to the clipboard when none of the probed executables exists, without
                    ' any dictionary entry appended.
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/edge/"
                    ' launchArguments stays empty when openExtInstallPage is False. Process.Start then
                    ' launches the browser with an empty argument string, so it opens on its own
                    ' start page and the help link is not shown.
                    Dim launchArguments As String = ""
                    ' Only this flag decides whether a URL goes onto the command line. It does not
                    ' affect the fallback further down, which copies extensionUrl either way.
                    If openExtInstallPage Then
                        ' startBrowserSuffix is looked up with the same key that selected this
                        ' Case. ContainsKey is tested first because reading Item with a missing
                        ' key throws KeyNotFoundException. That exception would land in the Catch
                        ' and skip the launch entirely.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            ' Worked example: if startBrowserSuffix mapped "msedge" to "install",
                            ' launchArguments becomes ".../support/extensions/edge/install". The base
                            ' already ends in a slash, so an entry that starts with "/" would
                            ' produce a doubled slash in the URL.
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            ' Without a dictionary entry, the launched browser opens the bare
                            ' family link. That is the same text the not-found path copies to the
                            ' clipboard.
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' File.Exists returns False rather than throwing for a missing, malformed or
                    ' inaccessible path. Each probe is therefore a plain test; in this chain only
                    ' Process.Start and Clipboard.SetText can raise.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge\Application\msedge.exe") Then
                        ' Process.Start(path, arguments) hands launchArguments to the browser as its
                        ' whole command line. A URL there is opened as a page, and an empty string
                        ' adds nothing. The method does not wait for the browser process and
                        ' ignores the returned Process.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Edge\Application\msedge.exe") Then
                        ' ApplicationData is the roaming profile folder. It is tried only when the
                        ' per-user local folder had no copy.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Edge\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Microsoft\Edge\Application\msedge.exe") Then
                        ' In a 32-bit process, ProgramFiles and ProgramFilesX86 resolve to the
                        ' same folder. These last two probes only look at different folders when
                        ' the app runs as a 64-bit process.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Microsoft\Edge\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft\Edge\Application\msedge.exe") Then
                        ' This is the final probe for this edition. If it also fails, control
                        ' drops into the clipboard fallback below.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft\Edge\Application\msedge.exe", launchArguments)
                    Else
                        ' Reached only when all four paths are missing. The link is copied before
                        ' the notification is queued, so the clipboard already holds it when the
                        ' message appears.
                        Clipboard.SetText(extensionUrl)


                        ' Task.Factory.StartNew runs showNotification on a thread-pool thread, so
                        ' StartBrowser returns without waiting for it. The returned Task is
                        ' discarded. An exception thrown inside the lambda stays on that Task and
                        ' never reaches the Catch below.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    ' WriteError receives any exception from the dictionary access, Process.Start
                    ' or Clipboard.SetText, for example a Win32Exception when the file cannot be
                    ' executed. After logging, control leaves the Select and the Sub ends
                    ' normally; the caller never sees the failure.
                    WriteError(ex)
                End Try

            ' "msedgebeta" probes the same four roots in the same order as "msedge", but under a
            ' separate edition folder. Both editions ship an executable named msedge.exe, so only
            ' the folder tells them apart.
            Case "msedgebeta"
                Try
                    ' This shares its base link with "msedge". Only a dictionary entry stored
                    ' under "msedgebeta" can make its launch URL differ.
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/edge/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The lookup uses the edition key, not the family key. An entry stored
                        ' only under "msedge" is not applied here, and this edition falls back to
                        ' the bare link.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If
                    ' The per-user local folder is tried first, so a user-level install of this
                    ' edition wins over a machine-wide one.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge Beta\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge Beta\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Edge Beta\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Edge Beta\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Microsoft\Edge Beta\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Microsoft\Edge Beta\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft\Edge Beta\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft\Edge Beta\Application\msedge.exe", launchArguments)
                    Else
                        ' The fallback copies the Edge base link, not launchArguments, even if a
                        ' dictionary entry exists for this edition.
                        Clipboard.SetText(extensionUrl)


                        ' The notification is queued on the thread pool exactly as in the stable
                        ' edition. Its text does not mention which edition was missing.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    ' A failure anywhere in this edition's branch is logged here. No other edition
                    ' is tried as a substitute.
                    WriteError(ex)
                End Try

            ' "msedgedev" repeats the Edge probe order under its own edition folder. Keeping one
            ' Case per edition means a new edition needs its own Case; no existing Case picks it
            ' up.
            Case "msedgedev"
                Try
                    ' The base link is identical for all three Edge keys.
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/edge/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' A missing "msedgedev" entry leaves launchArguments as the bare family link when
                        ' the flag is set.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Probe order is local, roaming, ProgramFilesX86, then ProgramFiles; the first
                    ' existing file is launched and the rest are not checked.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge Dev\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Microsoft\Edge Dev\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Edge Dev\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Edge Dev\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Microsoft\Edge Dev\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Microsoft\Edge Dev\Application\msedge.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft\Edge Dev\Application\msedge.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Microsoft\Edge Dev\Application\msedge.exe", launchArguments)
                    Else
                        ' Only reached after all four probes fail.
                        Clipboard.SetText(extensionUrl)


                        ' Fire-and-forget: the method continues immediately and returns while the
                        ' notification is still being shown.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    ' Errors are logged and swallowed, so the caller cannot tell a launch from a
                    ' failure.
                    WriteError(ex)
                End Try

            ' "chrome" uses the same four-root order as the Edge family, with the executable under
            ' its vendor's Application folder.
            Case "chrome"
                Try
                    ' This family has its own base link. Changing it changes both the launch URL
                    ' and the clipboard text for all three keys in this family.
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/chrome/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The dictionary is read only when openExtInstallPage is True. When the
                        ' flag is False, a malformed entry has no effect.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' A per-user copy in LocalApplicationData takes precedence over any
                    ' machine-wide install.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google\Chrome\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google\Chrome\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Google\Chrome\Application\chrome.exe") Then
                        ' This is the machine-wide 32-bit location. It is checked before
                        ' ProgramFiles in this family's order.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Google\Chrome\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Google\Chrome\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Google\Chrome\Application\chrome.exe", launchArguments)
                    Else
                        ' Fallback for "chrome": the family base link goes to the clipboard
                        ' unchanged.
                        Clipboard.SetText(extensionUrl)


                        ' The notification is sent off the calling thread, so showNotification
                        ' must not assume it runs on the UI thread.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    ' A thrown Process.Start is logged here, and the method does not continue to
                    ' later probes. A file that exists but fails to start is not retried at
                    ' another path.
                    WriteError(ex)
                End Try

            ' "chromebeta" has its own edition folder name but the same executable file name as
            ' "chrome".
            Case "chromebeta"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/chrome/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' Only an entry under "chromebeta" is used; an entry under "chrome" is
                        ' ignored here.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Probe order matches the stable edition: local, roaming, X86, then
                    ' ProgramFiles.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome Beta\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome Beta\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google\Chrome Beta\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google\Chrome Beta\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Google\Chrome Beta\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Google\Chrome Beta\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Google\Chrome Beta\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Google\Chrome Beta\Application\chrome.exe", launchArguments)
                    Else
                        ' The copied text is this family's base link, the same for all three keys
                        ' in the family.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    WriteError(ex)
                End Try

            ' "chromedev" is the third key in this family and follows the identical pattern with
            ' its own folder.
            Case "chromedev"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/chrome/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        If startBrowserSuffix.ContainsKey(browser) Then
                            ' Concatenation is plain string joining with no separator. The
                            ' dictionary value is appended directly after the trailing slash of
                            ' the base link.
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If
                    ' Like the other editions, the first existing path wins and later ones are not
                    ' probed.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome Dev\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome Dev\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google\Chrome Dev\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Google\Chrome Dev\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Google\Chrome Dev\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Google\Chrome Dev\Application\chrome.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Google\Chrome Dev\Application\chrome.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Google\Chrome Dev\Application\chrome.exe", launchArguments)
                    Else
                        ' The clipboard receives extensionUrl regardless of openExtInstallPage.
                        ' Even a caller that asked for no install page gets the link copied when
                        ' the browser is missing.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    WriteError(ex)
                End Try
            ' "brave" probes six locations. It checks LocalApplicationData and ApplicationData,
            ' then the same two roots with an extra Programs subfolder, then ProgramFilesX86 and
            ' ProgramFiles.
            Case "brave"
                Try
                    ' This family's base link is shared by its stable, beta and nightly keys.
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/brave/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' The direct local-folder layout is checked before the Programs-subfolder
                    ' layout. A copy in both places launches from the direct one.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\BraveSoftware\Brave-Browser\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\BraveSoftware\Brave-Browser\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BraveSoftware\Brave-Browser\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BraveSoftware\Brave-Browser\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\BraveSoftware\Brave-Browser\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\BraveSoftware\Brave-Browser\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\BraveSoftware\Brave-Browser\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\BraveSoftware\Brave-Browser\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\BraveSoftware\Brave-Browser\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\BraveSoftware\Brave-Browser\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\BraveSoftware\Brave-Browser\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\BraveSoftware\Brave-Browser\Application\brave.exe", launchArguments)
                    Else
                        ' Only reached after all six probes miss.
                        Clipboard.SetText(extensionUrl)


                        ' The notification runs on a pool thread. Any exception from
                        ' showNotification is invisible to the Catch below.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If


                Catch ex As Exception
                    ' Logs failures from the dictionary read, any of the six launches, or the
                    ' clipboard write.
                    WriteError(ex)
                End Try
            ' "bravebeta" uses the six-probe order of "brave" under the Beta-suffixed folder name.
            Case "bravebeta"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/brave/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The edition key selects its own dictionary entry, if one exists.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' First probe: the per-user local folder for the beta edition.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Beta\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Beta\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Beta\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Beta\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\BraveSoftware\Brave-Browser-Beta\Application\brave.exe", launchArguments)
                    Else
                        ' Fallback copies the shared base link for this family.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    WriteError(ex)
                End Try
            ' "bravenightly" follows the same six-probe order with the Nightly-suffixed folder.
            Case "bravenightly"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/brave/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' If present, the entry for "bravenightly" is appended to the shared base
                        ' link.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Direct local install first, then roaming, then the Programs variants, then
                    ' machine-wide.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\BraveSoftware\Brave-Browser-Nightly\Application\brave.exe", launchArguments)
                    Else
                        ' Copied only after every probe for this edition fails.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    WriteError(ex)
                End Try

            ' "firefox" differs from the Chromium-style cases in two ways. It checks ProgramFiles
            ' before ProgramFilesX86, and when no file is found it tries a Microsoft Store package
            ' before giving up.
            Case "firefox"
                Try
                    ' This base link is shared with the other keys of this family.
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/firefox/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The entry for "firefox" is looked up here. Its result is also what the
                        ' store branch later copies to the clipboard.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If


                    ' The executable sits directly in the product folder here, with no Application
                    ' subfolder as in the Chromium-style cases.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Mozilla Firefox\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Mozilla Firefox\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla Firefox\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mozilla Firefox\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Mozilla Firefox\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Mozilla Firefox\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Mozilla Firefox\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Mozilla Firefox\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Mozilla Firefox\firefox.exe") Then
                        ' In this family the native ProgramFiles folder is probed before
                        ' ProgramFilesX86, the reverse of the Edge, Chrome, Brave and Opera cases.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Mozilla Firefox\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Mozilla Firefox\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Mozilla Firefox\firefox.exe", launchArguments)
                    Else
                        ' StoreAppInstalled is asked about a package family name. Only when it
                        ' returns True is the packaged copy activated; otherwise control goes to
                        ' the plain copy-and-notify branch.
                        If StoreAppInstalled("Mozilla.Firefox_n80bbvh6b1yt2") Then
                            ' The inner Try keeps a failed activation inside this branch. The
                            ' failure is logged there and the outer Catch is not involved.
                            Try
                                ' ApplicationActivationManager is the Windows COM class that
                                ' starts packaged apps by Application User Model ID rather than by
                                ' file path.
                                Dim appMgr = New ApplicationActivationManager()
                                ' pid receives the launched process id through the ByRef argument
                                ' of ActivateApplication. Nothing in this method reads it
                                ' afterwards.
                                Dim pid As UInt32
                                ' The ID is the same package family name followed by "!App", the
                                ' package-relative application id. The arguments parameter is
                                ' Nothing, so the packaged copy starts without the help URL. That
                                ' is why the link is handed over by clipboard instead.
                                appMgr.ActivateApplication("Mozilla.Firefox_n80bbvh6b1yt2!App", Nothing, ActivateOptions.None, pid)
                                Console.WriteLine()
                                Console.ReadLine()
                                ' When the flag is False, the store copy is opened but nothing is
                                ' copied and no notification appears.
                                If openExtInstallPage Then
                                    ' launchArguments cannot be empty here because it was filled under
                                    ' the same openExtInstallPage condition. Unlike the
                                    ' extensionUrl fallbacks, this copy includes the dictionary
                                    ' entry when one exists.
                                    Clipboard.SetText(launchArguments)


                                    ' Copying happens before the notification is queued, so the
                                    ' link is ready when the message tells the user to paste it.
                                    Task.Factory.StartNew(Sub()
                                                              ShowNotification("Browser extension link copied", "Since this is the downloaded app from Microsoft's store, installing the browser extension manually is required. The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                                          End Sub)
                                End If
                            Catch ex As Exception
                                ' An activation error, such as a COM failure, skips the clipboard
                                ' step. The error is logged and nothing is copied.
                                WriteError(ex)
                            End Try
                        Else
                            ' Reached when neither a file nor the store package was found. The
                            ' bare base link is copied whatever the flag says.
                            Clipboard.SetText(extensionUrl)

                            ' This notification is queued on the thread pool like the others.
                            Task.Factory.StartNew(Sub()
                                                      ShowNotification("Browser extension link copied", "Since this is the downloaded app from Microsoft's store, installing the browser extension manually is required. The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                                  End Sub)
                        End If

                    End If


                Catch ex As Exception
                    ' Catches failures from the file probes, Process.Start, StoreAppInstalled or
                    ' the outer clipboard write. Activation errors are already handled by the
                    ' inner Catch.
                    WriteError(ex)
                End Try

            ' "firefoxdev" uses the six-probe order of "firefox" under its own product folder but
            ' has no store fallback. A miss goes straight to copy-and-notify.
            Case "firefoxdev"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/firefox/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The entry for "firefoxdev" is independent of the one for "firefox".
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Local folder first, then roaming, then the Programs variants, then
                    ' ProgramFiles before X86.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Firefox Developer Edition\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Firefox Developer Edition\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Firefox Developer Edition\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Firefox Developer Edition\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Firefox Developer Edition\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Firefox Developer Edition\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Firefox Developer Edition\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Firefox Developer Edition\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Firefox Developer Edition\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Firefox Developer Edition\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Firefox Developer Edition\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Firefox Developer Edition\firefox.exe", launchArguments)
                    Else
                        ' No store check in this edition; the base link is copied immediately.
                        Clipboard.SetText(extensionUrl)


                        ' The notification is fired off without waiting for it.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    ' Failures are logged and the method returns to its caller normally.
                    WriteError(ex)
                End Try


            ' "firefoxnightly" mirrors "firefoxdev": six file probes, no store fallback.
            Case "firefoxnightly"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/firefox/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' Appends the nightly edition's dictionary entry, when it has one, to the
                        ' shared base link.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Same order as the other editions in this family, with the nightly product
                    ' folder.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Firefox Nightly\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Firefox Nightly\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Firefox Nightly\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Firefox Nightly\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Firefox Nightly\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Firefox Nightly\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Firefox Nightly\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Firefox Nightly\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Firefox Nightly\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Firefox Nightly\firefox.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Firefox Nightly\firefox.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Firefox Nightly\firefox.exe", launchArguments)
                    Else
                        ' Only reached if all six probes miss.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If


                Catch ex As Exception
                    ' Logs the exception; no alternative edition is tried.
                    WriteError(ex)
                End Try

            ' "opera" uses the Brave-style order: direct local and roaming folders, then their
            ' Programs variants, then ProgramFilesX86 before ProgramFiles.
            Case "opera"
                Try
                    ' The base link is shared by the four keys of this family: "opera",
                    ' "operabeta", "operadev" and "operagx".
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/opera/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' Each of the four keys has its own optional dictionary entry.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' The executable sits directly in the product folder, as in the Firefox-family
                    ' paths.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera\opera.exe") Then
                        ' Machine-wide probes come last, with the 32-bit folder first.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera\opera.exe", launchArguments)
                    Else
                        ' The fallback copy is the same for all four keys in this family.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    ' Errors in this branch are logged and not rethrown.
                    WriteError(ex)
                End Try
            ' "operabeta" uses a folder name with a lowercase "beta". Windows path matching is
            ' case-insensitive, so the casing does not change which folders are found.
            Case "operabeta"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/opera/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The entry under "operabeta", if any, is appended.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Same six-probe order as "opera", using the beta folder.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera beta\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera beta\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera beta\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera beta\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera beta\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera beta\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera beta\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera beta\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera beta\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera beta\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera beta\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera beta\opera.exe", launchArguments)
                    Else
                        ' Reached only when every beta-edition probe fails.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    WriteError(ex)
                End Try
            ' "operadev" follows the same order with its own folder name.
            Case "operadev"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/opera/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The edition-specific entry is looked up; absent one, the bare link is
                        ' used.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' The first existing file among the six wins.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera developer\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera developer\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera developer\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera developer\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera developer\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera developer\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera developer\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera developer\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera developer\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera developer\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera developer\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera developer\opera.exe", launchArguments)
                    Else
                        ' Copies the family base link.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    WriteError(ex)
                End Try
            ' "operagx" is a separate edition folder checked with the same six-probe order.
            Case "operagx"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/opera/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' A dictionary entry under "operagx" gives this edition its own launch
                        ' URL.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Local folder first; a per-user install shadows any machine-wide copy.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera GX\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Opera GX\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera GX\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Opera GX\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera GX\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Opera GX\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera GX\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Opera GX\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera GX\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Opera GX\opera.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera GX\opera.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Opera GX\opera.exe", launchArguments)
                    Else
                        ' Fallback when the GX executable is absent in all six places.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    WriteError(ex)
                End Try

            ' "vivaldi" uses the six-probe order of the Firefox family, checking ProgramFiles
            ' before ProgramFilesX86. The executable lives under an Application subfolder.
            Case "vivaldi"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/vivaldi/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The entry for "vivaldi" is optional; without it, the bare link is the
                        ' launch argument.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Direct local folder first, then roaming, then the Programs variants.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Vivaldi\Application\vivaldi.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Vivaldi\Application\vivaldi.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Vivaldi\Application\vivaldi.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Vivaldi\Application\vivaldi.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Vivaldi\Application\vivaldi.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Vivaldi\Application\vivaldi.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Vivaldi\Application\vivaldi.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Vivaldi\Application\vivaldi.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Vivaldi\Application\vivaldi.exe") Then
                        ' This is the reverse of the Chromium-style order used by Edge, Chrome,
                        ' Brave and Opera: the native Program Files folder is tried before the
                        ' 32-bit one.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Vivaldi\Application\vivaldi.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Vivaldi\Application\vivaldi.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Vivaldi\Application\vivaldi.exe", launchArguments)
                    Else
                        ' Copied only when all six probes miss.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If


                Catch ex As Exception
                    ' Logged; the method ends without trying other browsers.
                    WriteError(ex)
                End Try

            ' "sidekick" uses the same six-probe order as "vivaldi": profile folders, Programs
            ' variants, then ProgramFiles before X86.
            Case "sidekick"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/sidekick/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' Only an entry stored under "sidekick" is appended.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If
                    ' Probing stops at the first existing file.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Sidekick\Application\sidekick.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Sidekick\Application\sidekick.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Sidekick\Application\sidekick.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Sidekick\Application\sidekick.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Sidekick\Application\sidekick.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Sidekick\Application\sidekick.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Sidekick\Application\sidekick.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Sidekick\Application\sidekick.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Sidekick\Application\sidekick.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Sidekick\Application\sidekick.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Sidekick\Application\sidekick.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Sidekick\Application\sidekick.exe", launchArguments)
                    Else
                        ' The fallback copies this key's base link.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    ' Failures are logged and swallowed.
                    WriteError(ex)
                End Try

            ' "librewolf" follows the "firefox" pattern: six file probes with ProgramFiles before
            ' X86, then a Microsoft Store package check before the final copy-and-notify.
            Case "librewolf"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/librewolf/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The same launchArguments computed here is what the store branch copies later.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If


                    ' The product folder name is all lowercase. Because Windows path matching
                    ' ignores case, a differently cased folder is still found.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\librewolf\librewolf.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\librewolf\librewolf.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\librewolf\librewolf.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\librewolf\librewolf.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\librewolf\librewolf.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\librewolf\librewolf.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\librewolf\librewolf.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\librewolf\librewolf.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\librewolf\librewolf.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\librewolf\librewolf.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\librewolf\librewolf.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\librewolf\librewolf.exe", launchArguments)
                    Else
                        ' Only when StoreAppInstalled returns True for this package family name is
                        ' activation attempted.
                        If StoreAppInstalled("31856maltejur.LibreWolf_ssmwz6s360tct") Then
                            Try
                                ' A new COM activation manager is created for each call; it is not
                                ' cached between calls.
                                Dim appMgr = New ApplicationActivationManager()
                                Dim pid As UInt32
                                ' The Application User Model ID is the package family name plus
                                ' "!App". No arguments are passed, so the link must reach the
                                ' browser through the clipboard.
                                appMgr.ActivateApplication("31856maltejur.LibreWolf_ssmwz6s360tct!App", Nothing, ActivateOptions.None, pid)
                                Console.WriteLine()
                                Console.ReadLine()
                                ' With the flag False, the packaged app is opened but nothing is
                                ' copied and no message is shown.
                                If openExtInstallPage Then
                                    ' Copies launchArguments, which includes any "librewolf" dictionary
                                    ' entry, rather than the bare base link.
                                    Clipboard.SetText(launchArguments)


                                    Task.Factory.StartNew(Sub()
                                                              ShowNotification("Browser extension link copied", "Since this is the downloaded app from Microsoft's store, installing the browser extension manually is required. The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                                          End Sub)
                                End If
                            Catch ex As Exception
                                ' An activation failure is logged here and the copy step after it
                                ' is skipped.
                                WriteError(ex)
                            End Try
                        Else
                            ' Neither an executable nor the package was found; the bare link is
                            ' copied whatever the flag says.
                            Clipboard.SetText(extensionUrl)
                            ' The notification is queued to the thread pool.
                            Task.Factory.StartNew(Sub()
                                                      ShowNotification("Browser extension link copied", "Since this is the downloaded app from Microsoft's store, installing the browser extension manually is required. The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                                  End Sub)
                        End If

                    End If


                Catch ex As Exception
                    ' Catches errors from probing, StoreAppInstalled and the outer clipboard
                    ' write.
                    WriteError(ex)
                End Try

            ' "arc" does no file probing. It always activates a packaged app through an
            ' Application User Model ID ending in "!Arc", whether or not openExtInstallPage is
            ' set.
            Case "arc"
                Try
                    ' The COM activation manager launches the package by ID, so the install folder
                    ' does not matter.
                    Dim appMgr = New ApplicationActivationManager()
                    ' pid is filled by the ByRef argument and then ignored.
                    Dim pid As UInt32
                    ' The arguments parameter is Nothing, so the browser opens without the help
                    ' URL; the clipboard step below supplies it.
                    appMgr.ActivateApplication("TheBrowserCompany.Arc_ttt1ap7aakyb4!Arc", Nothing, ActivateOptions.None, pid)
                    Console.WriteLine()
                    Console.ReadLine()
                Catch ex As Exception
                    ' The activation failure is logged, but execution continues. The link-building
                    ' and clipboard steps after End Try still run even when the browser did not
                    ' start.
                    WriteError(ex)
                End Try

                ' The link is built only after the activation attempt, outside any Try.
                Dim extensionUrl As String = "https://extensions-help.example/support/extensions/arc/"
                Dim launchArguments As String = ""
                If openExtInstallPage Then
                    ' The entry under "arc", if any, is appended to this key's base link.
                    If startBrowserSuffix.ContainsKey(browser) Then
                        launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                    Else
                        launchArguments = extensionUrl
                    End If
                End If


                ' When the caller did not ask for the install page, Exit Sub ends the whole method
                ' right after activation. Nothing is copied and no notification is shown.
                If Not openExtInstallPage Then
                    Exit Sub
                End If
                ' launchArguments is non-empty here because the flag is True. This call is outside any
                ' Try, so an exception from Clipboard.SetText propagates to StartBrowser's caller
                ' instead of going to WriteError.
                Clipboard.SetText(launchArguments)

                ' The notification is queued on the thread pool and the Case ends without waiting
                ' for it.
                Task.Factory.StartNew(Sub()
                                          ShowNotification("Browser extension link copied", "Since this is the downloaded app from Microsoft's store, installing the browser extension manually is required. The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                      End Sub)
            ' "zen" probes six places. It starts with the machine-wide ProgramFiles and
            ' ProgramFilesX86, then LocalApplicationData and ApplicationData, then the two
            ' Programs variants. A machine-wide install therefore wins over a per-user one.
            Case "zen"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/zen/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The optional entry under "zen" is appended to this key's base link.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' The native ProgramFiles folder is the first probe for this key.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Zen Browser\zen.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Zen Browser\zen.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Zen Browser\zen.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Zen Browser\zen.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Zen Browser\zen.exe") Then
                        ' Per-user folders are only consulted after both machine-wide probes miss.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Zen Browser\zen.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Zen Browser\zen.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Zen Browser\zen.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Zen Browser\zen.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Zen Browser\zen.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Zen Browser\zen.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Zen Browser\zen.exe", launchArguments)
                    Else
                        ' Copied only when all six probes miss.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    ' Errors are logged and the method returns normally.
                    WriteError(ex)
                End Try
            ' "ecosia" checks LocalApplicationData, ApplicationData, ProgramFiles,
            ' ProgramFilesX86, then the two Programs variants last.
            Case "ecosia"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/ecosia/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The entry for "ecosia" is used only if the dictionary has one.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' Per-user folders first, then machine-wide, with the Programs subfolder
                    ' layout tried last.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\EcosiaBrowser\Application\ecosiabrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\EcosiaBrowser\Application\ecosiabrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\EcosiaBrowser\Application\ecosiabrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\EcosiaBrowser\Application\ecosiabrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\EcosiaBrowser\Application\ecosiabrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\EcosiaBrowser\Application\ecosiabrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\EcosiaBrowser\Application\ecosiabrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\EcosiaBrowser\Application\ecosiabrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\EcosiaBrowser\Application\ecosiabrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\EcosiaBrowser\Application\ecosiabrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\EcosiaBrowser\Application\ecosiabrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\EcosiaBrowser\Application\ecosiabrowser.exe", launchArguments)
                    Else
                        ' The fallback copies this key's base link.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If


                Catch ex As Exception
                    ' Logs the exception and ends the Case.
                    WriteError(ex)
                End Try

            ' "comet" uses the same six-probe order as "ecosia": profile folders, then
            ' ProgramFiles before X86, then the Programs variants. The executable sits two folders
            ' deep under an Application folder.
            Case "comet"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/comet/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' Appends the "comet" entry, if present.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' The first existing path of the six is launched.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Perplexity\Comet\Application\comet.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Perplexity\Comet\Application\comet.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Perplexity\Comet\Application\comet.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Perplexity\Comet\Application\comet.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Perplexity\Comet\Application\comet.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Perplexity\Comet\Application\comet.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Perplexity\Comet\Application\comet.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Perplexity\Comet\Application\comet.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Perplexity\Comet\Application\comet.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Perplexity\Comet\Application\comet.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Perplexity\Comet\Application\comet.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Perplexity\Comet\Application\comet.exe", launchArguments)
                    Else
                        ' Reached only after all six probes fail.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If

                Catch ex As Exception
                    ' Failures are logged and swallowed like in every other Case.
                    WriteError(ex)
                End Try
            ' "floorp" uses the same order as "zen": ProgramFiles, ProgramFilesX86, the two
            ' profile folders, then the Programs variants.
            Case "floorp"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/floorp/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' The optional "floorp" entry is appended.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' These paths are joined with + instead of &. With two String operands, +
                    ' concatenates exactly like &.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\Ablaze Floorp\floorp.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\Ablaze Floorp\floorp.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\Ablaze Floorp\floorp.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\Ablaze Floorp\floorp.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Ablaze Floorp\floorp.exe") Then
                        ' Per-user locations are checked only after both machine-wide folders
                        ' miss.
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Ablaze Floorp\floorp.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Ablaze Floorp\floorp.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Ablaze Floorp\floorp.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Programs\Ablaze Floorp\floorp.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Programs\Ablaze Floorp\floorp.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Programs\Ablaze Floorp\floorp.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Programs\Ablaze Floorp\floorp.exe", launchArguments)
                    Else
                        ' Copies this key's base link when nothing was found.
                        Clipboard.SetText(extensionUrl)


                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    ' Logged and swallowed.
                    WriteError(ex)
                End Try
            ' "mullvad" follows the "ecosia" order: profile folders, then ProgramFiles and X86,
            ' then the Programs variants. The executable lies under a nested Release folder.
            Case "mullvad"
                Try
                    Dim extensionUrl As String = "https://extensions-help.example/support/extensions/mullvad/"
                    Dim launchArguments As String = ""
                    If openExtInstallPage Then
                        ' Appends the "mullvad" entry when one exists.
                        If startBrowserSuffix.ContainsKey(browser) Then
                            launchArguments = extensionUrl & startBrowserSuffix.Item(browser)
                        Else
                            launchArguments = extensionUrl
                        End If
                    End If

                    ' A per-user local install is found first.
                    If IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Programs\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe", launchArguments)
                    ElseIf IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe") Then
                        Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Programs\Mullvad\MullvadBrowser\Release\mullvadbrowser.exe", launchArguments)
                    Else
                        ' This is the last fallback in the method. After it, as after every Case,
                        ' control falls out of the Select and the Sub ends.
                        Clipboard.SetText(extensionUrl)


                        ' The notification is fired without waiting, the same as in all the other
                        ' Cases.
                        Task.Factory.StartNew(Sub()
                                                  ShowNotification("Browser extension link copied", "The link to the browser extension has been copied; manually paste it in your browser to install the extension.")
                                              End Sub)
                    End If
                Catch ex As Exception
                    ' Errors are logged; the last Case behaves like the others.
                    WriteError(ex)
                End Try

        End Select
    End Sub



End Class
