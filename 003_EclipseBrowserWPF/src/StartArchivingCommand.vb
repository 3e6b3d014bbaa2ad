' Starts archiving from the UI: Execute casts the command parameter to ArchiveViewModel and calls
' its StartArchiving, while CanExecute always returns True, so the command is never disabled.
Imports System.Windows.Input
Imports System.Windows.Forms

Class StartArchivingCommand
    Implements ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' The command parameter must be an ArchiveViewModel, or this cast throws an
        ' InvalidCastException.
        CType(parameter, ArchiveViewModel).StartArchiving()
    End Sub


End Class
