Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.IO

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

#Region "Import/export"
    ''' <summary>
    ''' Returns one encoded entry string for the picker chosen by type. "file" opens a multi-select
    ''' executable picker, and any other value opens a folder picker. Backslashes become forward
    ''' slashes, so C:\Tools\a.exe becomes "file:C:/Tools/a.exe", and several picks are joined with
    ''' "::", for example "file:C:/a.exe::file:C:/b.exe".
    ''' </summary>
    Function AddApplication(type As String) As String
        Select Case type
            Case "file"
                Dim applications As New List(Of String)
                Dim AddAppBrowse As New OpenFileDialog
                AddAppBrowse.Multiselect = True
                AddAppBrowse.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                AddAppBrowse.Filter = "Executable files (*.exe, *.bin, *.com)|*.exe;*.bin;*.com"
                AddAppBrowse.FilterIndex = 1
                If (AddAppBrowse.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                    For Each file As String In AddAppBrowse.FileNames
                        ' Each selected path gets its own "file:" prefix before joining, so
                        ' splitting on "::" gives back complete prefixed entries.
                        applications.Add("file:" + Regex.Replace(file, "\\", "/"))
                    Next
                End If
                ' When the dialog is cancelled the list is empty and Join yields an empty string,
                ' the same value the folder branch returns on cancel.
                Return Join(applications.ToArray, "::")

            Case Else
                Dim AddAppBrowse As New FolderBrowserDialog
                AddAppBrowse.RootFolder = Environment.SpecialFolder.MyComputer
                AddAppBrowse.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
                AddAppBrowse.ShowNewFolderButton = False

                If (AddAppBrowse.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                    ' Trailing slashes are trimmed after the slash conversion, so a drive root
                    ' such as D:\ becomes "folder:D:".
                    Return "folder:" + Regex.Replace(AddAppBrowse.SelectedPath, "\\", "/").TrimEnd("/"c)
                End If
        End Select
        ' Reached only when the folder dialog is not confirmed.
        Return ""
    End Function

    ''' <summary>
    ''' Reads a text file with one URL per line and returns the URLs as a JSON array string. It
    ''' returns "[]" when the dialog is cancelled, the file no longer exists or no line is kept,
    ''' and a one-element array holding an "error:" marker when the file has too many lines or
    ''' cannot be read.
    ''' </summary>
    Function ImportUrlsFromFile() As String
        Dim urlsJson As String = "[]"

        Dim import As New OpenFileDialog
        import.Title = "Import URLs from file..."
        import.Multiselect = False
        import.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        import.Filter = "Text file (*.txt)|*.txt"
        import.FilterIndex = 1

        If (import.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Try
                If File.Exists(import.FileName) Then
                    Dim urls() As String = {""}
                    Dim urlsList As New List(Of String)
                    urls = File.ReadAllLines(import.FileName)
                    ' The 5000 limit counts every line, blank ones included, because it is checked
                    ' before any filtering.
                    If (urls.Count > 5000) Then
                        urlsJson = "[""error:list-too-large""]"
                        Return urlsJson
                    End If
                    For Each url As String In urls
                        ' Tabs, line breaks and backslashes are removed and double quotes are
                        ' escaped as \" so each entry can sit inside JSON quotes. A line made only
                        ' of tabs ends up empty and is dropped.
                        url = Regex.Replace(url, "[\t\r\n\\]", "").Replace("""", "\""")
                        If url <> "" Then
                            urlsList.Add(url)
                        End If
                    Next
                    ' The array is assembled by hand: entries are joined with "," between quotes
                    ' and then wrapped, so a.com and b.com give ["a.com","b.com"].
                    If urlsList.Count > 0 Then
                        urlsJson = Join(urlsList.ToArray, """,""")
                        urlsJson = """" + urlsJson + """"
                        urlsJson = "[" + urlsJson + "]"
                    End If
                End If
            Catch ex As Exception
                urlsJson = "[""error:list-invalid""]"
            End Try
        End If

        Return urlsJson
    End Function

    ''' <summary>
    ''' Follows the same dialog, line limit, error markers and hand-built JSON as the URL import,
    ''' but reads application entries from the application list format.
    ''' </summary>
    Function ImportApplicationsFromFile() As String
        Dim applicationsJson As String = "[]"

        Dim import As New OpenFileDialog
        import.Title = "Import applications from file..."
        import.Multiselect = False
        import.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        import.Filter = "ZenriDex Blocker application list (*.ctbal)|*.ctbal"
        import.FilterIndex = 1

        If (import.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Try
                If File.Exists(import.FileName) Then
                    Dim apps() As String = File.ReadAllLines(import.FileName)
                    Dim appsList As New List(Of String)
                    If apps.Count > 5000 Then
                        applicationsJson = "[""error:list-too-large""]"
                        Return applicationsJson
                    End If
                    For Each app As String In apps
                        ' Blank lines are skipped before the prefix check, and rejected lines are
                        ' discarded without any error marker being returned.
                        If (app <> "") Then
                            ' Strip out invalid apps that do not start with proper application labels
                            If (app.StartsWith("file:") OrElse app.StartsWith("folder:") OrElse app.StartsWith("win10:") OrElse app.StartsWith("title:")) Then
                                ' Backslashes and double quotes are escaped so each entry can sit
                                ' inside JSON quotes.
                                appsList.Add(app.Replace("\", "\\").Replace("""", "\"""))
                            End If
                        End If
                    Next
                    If appsList.Count > 0 Then
                        applicationsJson = Join(appsList.ToArray, """,""")
                        applicationsJson = """" + applicationsJson + """"
                        applicationsJson = "[" + applicationsJson + "]"
                    End If
                End If
            Catch ex As Exception
                applicationsJson = "[""error:list-invalid""]"
            End Try
        End If

        Return applicationsJson
    End Function

    ''' <summary>
    ''' Saves the caller-supplied data unchanged through a save dialog. When listTab is "apps" the
    ''' dialog uses the application list extension. Any other value is treated as a URL list, saved
    ''' as .txt and named after the tab.
    ''' </summary>
    Sub ExportList(listTab As String, blockTitle As String, data As String)
        ' Lowercasing first matters because TextInfo.ToTitleCase leaves all-capital words
        ' untouched, so with it "STUDY time" becomes "Study Time". The fixed en-US culture keeps
        ' the casing the same under every system locale.
        Dim titleCase As String = New CultureInfo("en-US", False).TextInfo.ToTitleCase(blockTitle.ToLowerInvariant)
        Dim export As SaveFileDialog
        If listTab = "apps" Then
            export = New SaveFileDialog
            export.Title = "Export applications to file..."
            export.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            export.Filter = "ZenriDex Blocker application list (*.ctbal)|*.ctbal"
            export.FilterIndex = 1
            ' With that example the suggested name is "Study Time Applications List", and
            ' DefaultExt adds .ctbal if the user types a name without an extension.
            export.FileName = titleCase + " Applications List"
            export.DefaultExt = "ctbal"
        Else
            export = New SaveFileDialog
            export.Title = "Export URLs to file..."
            export.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            export.Filter = "Text file (*.txt)|*.txt"
            export.FilterIndex = 1
            ' The tab name is appended exactly as given, without title casing.
            export.FileName = titleCase + " " + listTab
            export.DefaultExt = "txt"
        End If

        If (export.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Try
                ' WriteAllText replaces any existing file at the chosen path.
                File.WriteAllText(export.FileName, data)
            Catch ex As Exception
                ' Write failures are shown to the user but not rethrown, so the caller gets no
                ' sign of whether the save succeeded. A cancelled dialog also just returns.
                MsgBox("Error writing to the selected location. Please try saving somewhere else.")
                Return
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes the caller's serialized block data unchanged to a block-list file chosen through a
    ''' save dialog.
    ''' </summary>
    Sub ExportBlocks(data As String)
        Dim export As New SaveFileDialog
        export.Title = "Export all blocks to file..."
        export.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        export.Filter = "ZenriDex Blocker block lists (*.ctbbl)|*.ctbbl"
        export.FilterIndex = 1
        ' The default name includes the machine name, for example "Block Lists from DESKTOP1" with
        ' .ctbbl added as the default extension.
        export.FileName = "Block Lists from " + Environment.MachineName
        export.DefaultExt = "ctbbl"

        If (export.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Try
                File.WriteAllText(export.FileName, data)
            Catch ex As Exception
                MsgBox("Error writing to the selected location. Please try saving somewhere else.")
                Return
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the raw text of a block file for the caller to parse. The only content check is that
    ''' the text begins with "{", so leading whitespace makes the check fail.
    ''' </summary>
    Function ImportBlocks() As String
        Dim import As New OpenFileDialog
        import.Title = "Import blocks from file..."
        import.Multiselect = False
        import.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        import.Filter = "ZenriDex Blocker block lists (*.ctbbl)|*.ctbbl"
        import.FilterIndex = 1

        If (import.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            Try
                If File.Exists(import.FileName) Then
                    Dim data As String = File.ReadAllText(import.FileName)
                    If (data.StartsWith("{")) Then
                        Return data
                    End If
                End If
            Catch ex As Exception
                Return "error:blocks-invalid"
            End Try
        End If

        ' A cancelled dialog, a missing file and content not starting with "{" all return the same
        ' marker as a read failure, so the caller cannot tell them apart.
        Return "error:blocks-invalid"
    End Function

#End Region

End Class
