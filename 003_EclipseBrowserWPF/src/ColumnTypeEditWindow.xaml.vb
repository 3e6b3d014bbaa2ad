' Keeps the currently selected column scrolled into view in the column type window, and supplies a
' command that opens that window modally over the shared preferences view model. Once the dialog
' closes, the command rebuilds the node menus so that changes to the column types appear in them.
Imports System.Windows.Controls

Public Class ColumnTypeEditWindow
    Private Sub CurrentColumnsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        'scroll our view to the selected item
        If e.AddedItems.Count > 0 Then
            CurrentColumnsList.ScrollIntoView(e.AddedItems(0))
        End If
    End Sub
End Class

Friend Class ShowColumnTypeEditDialog : Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim Dialog As New ColumnTypeEditWindow With {.DataContext = EclipseBrowser.Globals.SharedPreferencesViewModel}
        Dialog.ShowDialog()

        'Notify the node manager, so we can re-add the menu items
        EclipseBrowser.EclipseNodeViewModel.GenerateMenu()
    End Sub
End Class
