' Stand-in for Microsoft.WindowsAPICodePack.Dialogs (Windows' common file dialogs, not served as a package):
' the members the blocker calls, handing on to WinForms' own OpenFileDialog, SaveFileDialog and
' FolderBrowserDialog.
Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        None = 0
        Ok = 1
        Cancel = 2
    End Enum

    Public Class CommonFileDialogFilter
        Public Property DisplayName As String
        Public Property ExtensionList As String

        Public Sub New(displayName As String, extensionList As String)
            Me.DisplayName = displayName
            Me.ExtensionList = extensionList
        End Sub
    End Class

    Public MustInherit Class CommonFileDialog
        Public Property Title As String = ""
        Public Property InitialDirectory As String = ""
        Public Property EnsurePathExists As Boolean
        Public Property EnsureFileExists As Boolean
        Public ReadOnly Property Filters As New List(Of CommonFileDialogFilter)
        Public Property FileNames As String() = {}

        ''' <summary>
        ''' Gives Nothing before any dialog is shown and, after a cancel, whatever the WinForms
        ''' dialog left; the Code Pack's FileName throws InvalidOperationException in both cases.
        ''' </summary>
        Public ReadOnly Property FileName As String
            Get
                Return FileNames.FirstOrDefault()
            End Get
        End Property

        Protected Function FilterText() As String
            Return String.Join("|", Filters.Select(Function(f) f.DisplayName & "|" & f.ExtensionList))
        End Function

        Protected Shared Function Result(dialogResult As DialogResult) As CommonFileDialogResult
            Return If(dialogResult = DialogResult.OK, CommonFileDialogResult.Ok, CommonFileDialogResult.Cancel)
        End Function

        Public MustOverride Function ShowDialog() As CommonFileDialogResult
    End Class

    Public Class CommonOpenFileDialog
        Inherits CommonFileDialog

        Public Property IsFolderPicker As Boolean
        Public Property Multiselect As Boolean

        Public Overrides Function ShowDialog() As CommonFileDialogResult
            If IsFolderPicker Then
                Using dialog As New FolderBrowserDialog With {.Description = Title, .SelectedPath = InitialDirectory}
                    Dim answer = Result(dialog.ShowDialog())
                    FileNames = {dialog.SelectedPath}
                    Return answer
                End Using
            End If
            Using dialog As New OpenFileDialog With {.Title = Title, .InitialDirectory = InitialDirectory, .Multiselect = Multiselect,
                                                     .CheckPathExists = EnsurePathExists, .CheckFileExists = EnsureFileExists, .Filter = FilterText()}
                Dim answer = Result(dialog.ShowDialog())
                FileNames = dialog.FileNames
                Return answer
            End Using
        End Function
    End Class

    Public Class CommonSaveFileDialog
        Inherits CommonFileDialog

        Public Property DefaultExtension As String = ""
        Public Property DefaultFileName As String = ""

        Public Overrides Function ShowDialog() As CommonFileDialogResult
            Using dialog As New SaveFileDialog With {.Title = Title, .InitialDirectory = InitialDirectory, .DefaultExt = DefaultExtension,
                                                     .FileName = DefaultFileName, .Filter = FilterText()}
                Dim answer = Result(dialog.ShowDialog())
                FileNames = {dialog.FileName}
                Return answer
            End Using
        End Function
    End Class

End Namespace
