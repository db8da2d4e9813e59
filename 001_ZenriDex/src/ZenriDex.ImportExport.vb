' Builds the tray menu's quick-start list from the configured blocks, and runs the file dialogs
' that import and export block lists. TrayMenu_Opening rebuilds startTimerList from
' settings.Blocks every time the tray menu opens, applying the password rules each time.
' AddApplication, ImportUrlsFromFile and ImportApplicationsFromFile each show an open dialog and
' return text for the caller: a "::"-joined entry list, or a JSON array with error markers inside
' it when an import fails. ExportList and ExportBlocks take text that is already serialized and
' write it unchanged to the path the user picks. The three button methods open support pages in
' the default browser.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.WindowsAPICodePack.Dialogs

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs each time the tray menu opens. The quick-start list is rebuilt from scratch, not
    ''' patched, so blocks added, removed or started since the last opening show correctly.
    ''' </summary>
    Private Sub TrayMenu_Opening(sender As Object, e As CancelEventArgs) Handles trayMenu.Opening
        Try
            'Quick start list
            Dim startTimerRequired As Boolean = False
            ' Plain blocks and Frozen Turkey blocks are collected apart because the Frozen Turkey
            ' entries go after a separator, and only when that mode is on.
            Dim customQuickStartDurations As New List(Of ToolStripMenuItem)
            Dim customLockOnQuickStartDurations As New List(Of ToolStripMenuItem)
            ' Entries are built only when no password is set, or when PasswordStrict is not "true"
            ' and Tools.Split of it yields no "newblocks" item. Otherwise both lists stay empty
            ' and startTimerList is disabled below.
            If settings.Options.Password = "" OrElse (settings.Options.PasswordStrict <> "true" AndAlso Not Tools.Split(settings.Options.PasswordStrict, {","}).Contains("newblocks")) Then
                For Each pair As KeyValuePair(Of String, Block) In settings.Blocks
                    ' Keys equal to "Frozen Turkey" or starting with "Frozen Turkey," go to the
                    ' lock-on list. Every other key goes to the plain list.
                    If pair.Key = "Frozen Turkey" OrElse pair.Key.StartsWith("Frozen Turkey,") Then
                        Dim bKey As String = pair.Key
                        If bKey.StartsWith("Frozen Turkey,") Then
                            ' Strips the 14-character prefix "Frozen Turkey," for display, so key
                            ' "Frozen Turkey,Evenings" shows as "Evenings...". A bare "Frozen
                            ' Turkey" key keeps its full text, and the entry's Name always holds
                            ' the untouched key.
                            bKey = bKey.Remove(0, 14)
                        End If
                        ' Starts disabled. The entry only gains a duration submenu below when its
                        ' block is not already enabled.
                        Dim menuEntry As New ToolStripMenuItem(bKey & "...", Nothing, Nothing, pair.Key) With {
                            .Enabled = False
                        }
                        ' Set for every block, running or not, so startTimerList is enabled
                        ' whenever any block exists, even if all its entries are greyed out.
                        startTimerRequired = True

                        If pair.Value.Enabled = "false" Then
                            ' Each sub-item's Name is its duration in minutes, for example 18
                            ' hours = 18 × 60 = 1080. All of them route to
                            ' QuickStartParseFromMenu. This list has no "0" entry.
                            Dim subentries = New List(Of ToolStripMenuItem) From {
                                New ToolStripMenuItem("Block this device for 1 day", Nothing, AddressOf QuickStartParseFromMenu, "1440"),
                                New ToolStripMenuItem("Block this device for 18 hours", Nothing, AddressOf QuickStartParseFromMenu, "1080"),
                                New ToolStripMenuItem("Block this device for 12 hours", Nothing, AddressOf QuickStartParseFromMenu, "720"),
                                New ToolStripMenuItem("Block this device for 8 hours", Nothing, AddressOf QuickStartParseFromMenu, "480"),
                                New ToolStripMenuItem("Block this device for 7 hours", Nothing, AddressOf QuickStartParseFromMenu, "420"),
                                New ToolStripMenuItem("Block this device for 6 hours", Nothing, AddressOf QuickStartParseFromMenu, "360"),
                                New ToolStripMenuItem("Block this device for 5 hours", Nothing, AddressOf QuickStartParseFromMenu, "300"),
                                New ToolStripMenuItem("Block this device for 4 hours", Nothing, AddressOf QuickStartParseFromMenu, "240"),
                                New ToolStripMenuItem("Block this device for 3 hours", Nothing, AddressOf QuickStartParseFromMenu, "180"),
                                New ToolStripMenuItem("Block this device for 2 hours", Nothing, AddressOf QuickStartParseFromMenu, "120"),
                                New ToolStripMenuItem("Block this device for 90 minutes", Nothing, AddressOf QuickStartParseFromMenu, "90"),
                                New ToolStripMenuItem("Block this device for 1 hour", Nothing, AddressOf QuickStartParseFromMenu, "60"),
                                New ToolStripMenuItem("Block this device for 50 minutes", Nothing, AddressOf QuickStartParseFromMenu, "50"),
                                New ToolStripMenuItem("Block this device for 45 minutes", Nothing, AddressOf QuickStartParseFromMenu, "45"),
                                New ToolStripMenuItem("Block this device for 40 minutes", Nothing, AddressOf QuickStartParseFromMenu, "40"),
                                New ToolStripMenuItem("Block this device for 30 minutes", Nothing, AddressOf QuickStartParseFromMenu, "30"),
                                New ToolStripMenuItem("Block this device for 25 minutes", Nothing, AddressOf QuickStartParseFromMenu, "25"),
                                New ToolStripMenuItem("Block this device for 20 minutes", Nothing, AddressOf QuickStartParseFromMenu, "20"),
                                New ToolStripMenuItem("Block this device for 15 minutes", Nothing, AddressOf QuickStartParseFromMenu, "15"),
                                New ToolStripMenuItem("Block this device for 10 minutes", Nothing, AddressOf QuickStartParseFromMenu, "10"),
                                New ToolStripMenuItem("Block this device for 5 minutes", Nothing, AddressOf QuickStartParseFromMenu, "5")
                            }
                            menuEntry.Enabled = True
                            menuEntry.DropDownItems.AddRange(subentries.ToArray())
                        End If

                        ' The entry is added even when disabled, so a running block still appears,
                        ' greyed out.
                        customLockOnQuickStartDurations.Add(menuEntry)
                    Else
                        Dim menuEntry As New ToolStripMenuItem(pair.Key & "...", Nothing, Nothing, pair.Key) With {
                            .Enabled = False
                        }
                        startTimerRequired = True

                        If pair.Value.Enabled = "false" Then
                            ' Same minute values as the Frozen Turkey list, plus "0" for starting
                            ' the block with no lock.
                            Dim subentries = New List(Of ToolStripMenuItem) From {
                                New ToolStripMenuItem("Start and lock for 1 day", Nothing, AddressOf QuickStartParseFromMenu, "1440"),
                                New ToolStripMenuItem("Start and lock for 18 hours", Nothing, AddressOf QuickStartParseFromMenu, "1080"),
                                New ToolStripMenuItem("Start and lock for 12 hours", Nothing, AddressOf QuickStartParseFromMenu, "720"),
                                New ToolStripMenuItem("Start and lock for 8 hours", Nothing, AddressOf QuickStartParseFromMenu, "480"),
                                New ToolStripMenuItem("Start and lock for 7 hours", Nothing, AddressOf QuickStartParseFromMenu, "420"),
                                New ToolStripMenuItem("Start and lock for 6 hours", Nothing, AddressOf QuickStartParseFromMenu, "360"),
                                New ToolStripMenuItem("Start and lock for 5 hours", Nothing, AddressOf QuickStartParseFromMenu, "300"),
                                New ToolStripMenuItem("Start and lock for 4 hours", Nothing, AddressOf QuickStartParseFromMenu, "240"),
                                New ToolStripMenuItem("Start and lock for 3 hours", Nothing, AddressOf QuickStartParseFromMenu, "180"),
                                New ToolStripMenuItem("Start and lock for 2 hours", Nothing, AddressOf QuickStartParseFromMenu, "120"),
                                New ToolStripMenuItem("Start and lock for 90 minutes", Nothing, AddressOf QuickStartParseFromMenu, "90"),
                                New ToolStripMenuItem("Start and lock for 1 hour", Nothing, AddressOf QuickStartParseFromMenu, "60"),
                                New ToolStripMenuItem("Start and lock for 50 minutes", Nothing, AddressOf QuickStartParseFromMenu, "50"),
                                New ToolStripMenuItem("Start and lock for 45 minutes", Nothing, AddressOf QuickStartParseFromMenu, "45"),
                                New ToolStripMenuItem("Start and lock for 40 minutes", Nothing, AddressOf QuickStartParseFromMenu, "40"),
                                New ToolStripMenuItem("Start and lock for 30 minutes", Nothing, AddressOf QuickStartParseFromMenu, "30"),
                                New ToolStripMenuItem("Start and lock for 25 minutes", Nothing, AddressOf QuickStartParseFromMenu, "25"),
                                New ToolStripMenuItem("Start and lock for 20 minutes", Nothing, AddressOf QuickStartParseFromMenu, "20"),
                                New ToolStripMenuItem("Start and lock for 15 minutes", Nothing, AddressOf QuickStartParseFromMenu, "15"),
                                New ToolStripMenuItem("Start and lock for 10 minutes", Nothing, AddressOf QuickStartParseFromMenu, "10"),
                                New ToolStripMenuItem("Start and lock for 5 minutes", Nothing, AddressOf QuickStartParseFromMenu, "5"),
                                New ToolStripMenuItem("Start with no lock", Nothing, AddressOf QuickStartParseFromMenu, "0")
                            }
                            menuEntry.Enabled = True
                            menuEntry.DropDownItems.AddRange(subentries.ToArray())
                        End If

                        ' As with the lock-on list, disabled entries for running blocks are kept
                        ' so they stay visible.
                        customQuickStartDurations.Add(menuEntry)
                    End If
                Next
            End If
            ' Clearing first is needed because this handler runs on every opening; without it,
            ' each opening would append another copy of every entry.
            startTimerList.DropDownItems.Clear()
            If startTimerRequired Then
                startTimerList.Enabled = True
                ' Sorted by visible text, so "Social..." comes before "Work..." whatever order
                ' settings.Blocks holds.
                startTimerList.DropDownItems.AddRange(customQuickStartDurations.OrderBy(Function(x) x.Text).ToArray())
                ' Lock-on entries are shown only when FrozenTurkeyMode is exactly the string
                ' "true". They still count toward startTimerRequired above.
                If settings.Options.FrozenTurkeyMode = "true" Then
                    startTimerList.DropDownItems.Add(New ToolStripSeparator())
                    startTimerList.DropDownItems.AddRange(customLockOnQuickStartDurations.OrderBy(Function(x) x.Text).ToArray())
                End If
            Else
                ' Disabled when no block exists or the password rules skipped the loop.
                startTimerList.Enabled = False
            End If
        Catch ex As Exception
            ' Any exception is passed to WriteError and e.Cancel is left unset, so the menu still
            ' opens with whatever list state had been reached.
            WriteError(ex)
        End Try
    End Sub

    Public Sub UpdateButton()
        Try
            ' The URL is opened through the shell's default handler. Failures such as a missing
            ' handler go to WriteError, not to the user.
            Process.Start("http://vendor-site.example/support/update/win/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub UpgradeButton()
        Try
            Process.Start("https://vendor-site.example/support/upgrade/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    Public Sub StoryButton()
        Try
            Process.Start("https://vendor-site.example/support/story/")
        Catch ex As Exception
            WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any type other than "file" opens a folder picker. Cancelling returns an empty string, since
    ''' joining an empty list gives "".
    ''' </summary>
    Public Function AddApplication(type As String) As String
        Select Case type
            Case "file"
                Dim appfiles As New List(Of String)()
                Dim exeDialog = New CommonOpenFileDialog With {
                    .Title = "Add exe file to block...",
                    .IsFolderPicker = False,
                    .Multiselect = True,
                    .EnsurePathExists = False,
                    .EnsureFileExists = True,
                    .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                }

                ' Only .exe, .bin and .com files are offered in the dialog.
                exeDialog.Filters.Add(New CommonFileDialogFilter("Executable files (*.exe, *.bin, *.com)", "*.exe;*.bin;*.com"))
                If exeDialog.ShowDialog() = CommonFileDialogResult.Ok Then
                    For Each filename As String In exeDialog.FileNames
                        ' Backslashes become forward slashes, so C:\Games\a.exe gives
                        ' file:C:/Games/a.exe. Several picks are joined as "file:...::file:...".
                        appfiles.Add("file:" & Regex.Replace(filename, "\\", "/"))
                    Next
                End If
                Return String.Join("::", appfiles)
            Case Else
                Dim appfolders As New List(Of String)()
                Dim folderDialog = New CommonOpenFileDialog With {
                    .Title = "Add folder to block...",
                    .IsFolderPicker = True,
                    .Multiselect = True,
                    .EnsurePathExists = True,
                    .EnsureFileExists = False,
                    .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                }

                If folderDialog.ShowDialog() = CommonFileDialogResult.Ok Then
                    For Each foldername As String In folderDialog.FileNames
                        ' A trailing slash is trimmed after the slash swap, so a drive root C:\
                        ' becomes folder:C: and no folder entry ends in "/".
                        appfolders.Add("folder:" & Regex.Replace(foldername, "\\", "/").TrimEnd("/"c))
                    Next
                End If
                Return String.Join("::", appfolders)
        End Select
    End Function

    ''' <summary>
    ''' Returns JSON array text: "[]" when cancelled or when every line is blank,
    ''' ["error:list-too-large"] past 5000 lines, and ["error:list-invalid"] when reading throws.
    ''' </summary>
    Public Function ImportUrlsFromFile() As String
        Dim urlsJson As String = "[]"
        Dim importFileDialog = New CommonOpenFileDialog With {
            .Title = "Import URLs from file...",
            .IsFolderPicker = False,
            .Multiselect = False,
            .EnsurePathExists = False,
            .EnsureFileExists = True,
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        }
        importFileDialog.Filters.Add(New CommonFileDialogFilter("Text file (*.txt)", "*.txt"))

        If importFileDialog.ShowDialog() = CommonFileDialogResult.Ok Then
            Try
                If File.Exists(importFileDialog.FileName) Then
                    'OK CONTINUE PARSING THE FILE HERE
                    Dim lines As String() = {""}
                    Dim finalLines As New List(Of String)
                    lines = File.ReadAllLines(importFileDialog.FileName)
                    'NEED TO LIMIT TO 5000 LINES TOTAL IN A FILE
                    If lines.Count() > 5000 Then
                        urlsJson = "[""error:list-too-large""]"
                    Else
                        'REMOVE TABS AND NEWLINES WITH SCRUFFY REGEX NOW
                        For Each line In lines
                            ' Tabs, CR, LF and backslashes are deleted outright, not escaped, so
                            ' a\b becomes ab. Quotes then become \" so each URL stays one JSON
                            ' string element.
                            Dim cleanLine As String = Regex.Replace(line, "[\t\r\n\\]", "").Replace("""", "\""")
                            ' Blank lines are skipped after cleaning, so a line holding only tabs
                            ' is dropped too. If every line is skipped, the result stays [].
                            If cleanLine = "" Then
                                Continue For
                            End If
                            finalLines.Add(cleanLine)
                        Next
                        ' Joining with "," and wrapping in [" and "] gives, for lines a.com and
                        ' b.org, ["a.com","b.org"].
                        If finalLines.Count > 0 Then
                            'JOIN WITH COMMA
                            urlsJson = String.Join(""",""", finalLines)
                            'Add brackets to get stringified array
                            urlsJson = "[""" & urlsJson & """]"
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Covers read failures such as a locked or unreadable file. Any partial result is
                ' discarded.
                urlsJson = "[""error:list-invalid""]"
            End Try
        End If
        Return urlsJson
    End Function

    ''' <summary>
    ''' Reads an application list file and returns JSON array text, using the same empty, too-large
    ''' and invalid results as URL import.
    ''' </summary>
    Public Function ImportApplicationsFromFile() As String
        Dim applicationsJson As String = "[]"
        Dim importFileDialog = New CommonOpenFileDialog With {
            .Title = "Import applications from file...",
            .IsFolderPicker = False,
            .Multiselect = False,
            .EnsurePathExists = False,
            .EnsureFileExists = True,
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        }
        importFileDialog.Filters.Add(New CommonFileDialogFilter("ZenriDex Blocker application list (*.ctbal)", "*.ctbal"))

        If importFileDialog.ShowDialog() = CommonFileDialogResult.Ok Then
            Try
                If File.Exists(importFileDialog.FileName) Then
                    'OK CONTINUE PARSING THE FILE HERE
                    Dim lines As String() = File.ReadAllLines(importFileDialog.FileName)
                    ' Only lines beginning with file:, folder:, win10: or title: are kept, checked
                    ' case-sensitively. Every other line is dropped without notice.
                    Dim finalLines As New List(Of String)
                    'NEED TO LIMIT TO 5000 LINES TOTAL IN A FILE
                    If lines.Count() > 5000 Then
                        applicationsJson = "[""error:list-too-large""]"
                    Else
                        ' Backslashes are doubled before quotes are escaped, because the reverse
                        ' order would double the backslash added for each quote. Unlike URL
                        ' import, backslashes are kept, so file:C:\x.exe becomes file:C:\\x.exe in
                        ' the JSON text.
                        For Each line In lines
                            ' Lines of only whitespace also fail the prefix check below and are
                            ' dropped. If nothing is kept, the result stays [].
                            If line = "" Then
                                Continue For
                            End If
                            'ALLOW ONLY SPECIFIC APPLICATION LIST ENTRIES HERE
                            If line.StartsWith("file:") OrElse line.StartsWith("folder:") OrElse line.StartsWith("win10:") OrElse line.StartsWith("title:") Then
                                ' Backslashes and quotes are escaped, as a JSON string needs.
                                finalLines.Add(line.Replace("\", "\\").Replace("""", "\"""))
                            End If
                        Next
                        ' Joined the same way as URL import, so the caller gets one array string
                        ' such as ["file:a","title:b"].
                        If finalLines.Count > 0 Then
                            'JOIN WITH COMMA
                            applicationsJson = String.Join(""",""", finalLines)
                            'Add brackets to get stringified array
                            applicationsJson = "[""" & applicationsJson & """]"
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception while reading gives the invalid marker, not a partial list.
                applicationsJson = "[""error:list-invalid""]"
            End Try
        End If
        Return applicationsJson
    End Function

    ''' <summary>
    ''' data is written as given. The caller must already have serialized it in the format that
    ''' matches listTab.
    ''' </summary>
    Public Sub ExportList(listTab As String, blockTitle As String, data As String)
        ' Lower-casing first lets ToTitleCase recase words that were all capitals, so "MY WORK
        ' block" becomes "My Work Block". The en-US culture with user overrides off keeps the
        ' result independent of the user's regional settings.
        Dim safeTitle As String = New CultureInfo("en-US", False).TextInfo.ToTitleCase(blockTitle.ToLowerInvariant())
        Dim exportFileDialog As CommonSaveFileDialog

        ' Only "apps" gets the .ctbal application format. Any other tab name is saved as a .txt
        ' file named after the tab, such as "My Work Block Allowlist.txt".
        If listTab = "apps" Then
            exportFileDialog = New CommonSaveFileDialog With {
                .Title = "Export applications to file...",
                .DefaultExtension = "ctbal",
                .DefaultFileName = safeTitle & " Applications List",
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            }
            exportFileDialog.Filters.Add(New CommonFileDialogFilter("ZenriDex Blocker application list (*.ctbal)", "*.ctbal"))
        Else
            exportFileDialog = New CommonSaveFileDialog With {
                .Title = "Export URLs to file...",
                .DefaultExtension = "txt",
                .DefaultFileName = safeTitle & " " & listTab,
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            }
            exportFileDialog.Filters.Add(New CommonFileDialogFilter("Text file (*.txt)", "*.txt"))
        End If

        If exportFileDialog.ShowDialog() = CommonFileDialogResult.Ok Then
            Try
                ' WriteAllText replaces any existing file at the chosen path.
                File.WriteAllText(exportFileDialog.FileName, data)
            Catch ex As Exception
                ' Write failures are shown to the user in a message box rather than passed to
                ' WriteError, so the user can pick another location.
                MsgBox("Error writing to the selected location. Please try saving somewhere else.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves the whole serialized block set under a default name built from the machine name, for
    ''' example "Block Lists from DESK01.ctbbl".
    ''' </summary>
    Public Sub ExportBlocks(data As String)
        Dim exportFileDialog = New CommonSaveFileDialog With {
            .Title = "Export all blocks to file...",
            .DefaultExtension = "ctbbl",
            .DefaultFileName = "Block Lists from " & Environment.MachineName,
            .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        }
        exportFileDialog.Filters.Add(New CommonFileDialogFilter("ZenriDex Blocker block lists (*.ctbbl)", "*.ctbbl"))

        If exportFileDialog.ShowDialog() = CommonFileDialogResult.Ok Then
            Try
                ' As with ExportList, an existing file is overwritten and errors produce only a
                ' message box.
                File.WriteAllText(exportFileDialog.FileName, data)
            Catch ex As Exception
                MsgBox("Error writing to the selected location. Please try saving somewhere else.")
            End Try
        End If
    End Sub

End Class
