' Stand-in for the WindowsAPICodePack's CommonOpenFileDialog, which no registry reachable here
' serves. It holds only what cybeTra's file and folder pickers call and hands on to Windows Forms:
' OpenFileDialog for files, FolderBrowserDialog for a folder.

Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        None
        Ok
        Cancel
    End Enum

    Public Class CommonOpenFileDialog
        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Property Title As String
        Public Property IsFolderPicker As Boolean
        Public Property Multiselect As Boolean
        Public Property EnsurePathExists As Boolean
        Public Property InitialDirectory As String
        Public Property FileNames As IEnumerable(Of String) = New String() {}

        Public Function ShowDialog() As CommonFileDialogResult
            If IsFolderPicker Then
                Using dialog As New Global.System.Windows.Forms.FolderBrowserDialog With {.Description = Title, .SelectedPath = InitialDirectory}
                    If dialog.ShowDialog() <> Global.System.Windows.Forms.DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileNames = New String() {dialog.SelectedPath}
                End Using
            Else
                Using dialog As New Global.System.Windows.Forms.OpenFileDialog With {.Title = Title, .Multiselect = Multiselect, .CheckPathExists = EnsurePathExists, .InitialDirectory = InitialDirectory}
                    If dialog.ShowDialog() <> Global.System.Windows.Forms.DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileNames = dialog.FileNames
                End Using
            End If
            Return CommonFileDialogResult.Ok
        End Function
    End Class

End Namespace
