Imports System.Windows.Input
Imports System.Windows.Forms

Class BrowseCommand
    Implements ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        Dim ArchiveViewModel As ArchiveViewModel = CType(parameter, ArchiveViewModel)

        Dim folderBrowser As New System.Windows.Forms.FolderBrowserDialog()
        ' Preselecting the current destination makes the dialog open at that folder.
        folderBrowser.SelectedPath = ArchiveViewModel.DestinationFolder

        Dim result As DialogResult = folderBrowser.ShowDialog() 'shows the window with the OK or CANCEL option

        ' Cancelling or closing the dialog leaves DestinationFolder unchanged. Only OK writes the
        ' new path back.
        If result = DialogResult.OK Then 'if OK, set the folder path to the selected path 
            ArchiveViewModel.DestinationFolder = folderBrowser.SelectedPath
        End If

    End Sub
End Class
