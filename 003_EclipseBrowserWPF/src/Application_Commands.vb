' Two WPF commands that act on the browser held in EclipseBrowser.Globals.CurrentBrowser: one
' shows its about box, the other flips tree view visibility. CanExecute always returns true and
' CanExecuteChanged is never raised, so bound controls stay enabled.
Imports System.Windows.Input
Imports System.Windows.Controls

#Region "Application Commands"
Class ShowAboutBox : Implements System.Windows.Input.ICommand
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        EclipseBrowser.Globals.CurrentBrowser.ShowAboutBox()
    End Sub
End Class

Class ChangeDataTreeVisibility : Implements System.Windows.Input.ICommand
    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        EclipseBrowser.Globals.CurrentBrowser.TreeViewVisible = Not EclipseBrowser.Globals.CurrentBrowser.TreeViewVisible
        ' Expects the invoking MenuItem as the command parameter; its check mark is read back
        ' after the toggle, so it shows the new visibility.
        Dim mi As MenuItem = parameter
        mi.IsChecked = EclipseBrowser.Globals.CurrentBrowser.TreeViewVisible
    End Sub
End Class

#End Region 'Application Commands
