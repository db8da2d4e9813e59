' Lets the user choose a block-list file to import and a location for exported statistics, using
' Windows API Code Pack dialogs that open in the user profile folder. ImportBlocks returns either
' the file's text or the string "error:blocks-invalid", so callers must check for that value
' before parsing. ExportStats writes whatever it is given as the file's whole text and shows a
' message box if the write fails.
Imports System.ComponentModel
Imports System.Globalization
Imports Microsoft.Win32
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Application = System.Windows.Forms.Application
Imports Shapes = System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class ZenriDex
    Inherits System.Windows.Forms.Form

#Region "Importing and Exporting Lists"

    Public Function ImportBlocks() As String
        Dim importFileDialog As New Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog With {
                .Title = "Import blocks from file...",
                .IsFolderPicker = False,
                .Multiselect = False,
                .EnsurePathExists = False,
                .EnsureFileExists = True,
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            }
        importFileDialog.Filters.Add(New Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogFilter("ZenriDex Blocker block lists (*.ctbbl)", "*.ctbbl"))

        If importFileDialog.ShowDialog() = Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogResult.Ok Then
            Try
                If IO.File.Exists(importFileDialog.FileName) Then
                    ' The read goes through ReadAllTextWithRetry with arguments 3 and 500. Any
                    ' exception that escapes it is caught below and becomes the error string.
                    Dim importedBlocks As String = ReadAllTextWithRetry(importFileDialog.FileName, 3, 500)
                    ' Only text starting with "{" is accepted. A file that starts with anything
                    ' else, including an empty file, gets the same error string as a cancelled
                    ' dialog.
                    If importedBlocks.StartsWith("{") Then
                        Return importedBlocks
                    End If
                End If
            Catch ex As Exception
                Return "error:blocks-invalid"
            End Try
        End If

        Return "error:blocks-invalid"
    End Function

    Public Sub ExportStats(data As Object)
        Dim saveFileDialog As New Microsoft.WindowsAPICodePack.Dialogs.CommonSaveFileDialog With {
                .Title = "Export statistics to file...",
                .DefaultExtension = "csv",
                .DefaultFileName = "ZenriDex Blocker Statistics",
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            }
        saveFileDialog.Filters.Add(New Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogFilter("CSV file (*.csv)", "*.csv"))

        If saveFileDialog.ShowDialog() = Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogResult.Ok Then
            Try
                ' Any existing file at the chosen path is replaced entirely. A cancelled dialog
                ' writes nothing.
                IO.File.WriteAllText(saveFileDialog.FileName, data)
            Catch ex As Exception
                MsgBox("Error writing to the selected location. Please try saving somewhere else.")
            End Try
        End If
    End Sub

#End Region

End Class
