' Supplies a command that opens the database list window modally, bound to the shared preferences
' view model. Because ShowDialog blocks until the window closes, the node menus are regenerated
' only after the user has finished editing the list.
Imports System.Windows
Imports System.Windows.Controls


Friend Class ShowManageDatabasesDialog : Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        Dim Dialog As New DataBaseListEditWindow With {.DataContext = EclipseBrowser.Globals.SharedPreferencesViewModel}
        Dialog.ShowDialog()

        'Notify the node manager, so we can re-add the menu items
        EclipseBrowser.EclipseNodeViewModel.GenerateMenu()
    End Sub
End Class
Public Class DataBaseListEditWindow
End Class
