' Opens the view model's destination folder by passing its path to Process.Start, which lets the
' shell open it; CanExecute always returns True, so CanExecuteChanged is never raised.
Imports System.Windows.Input
Imports System.Windows.Forms

Class ViewCommand
    Implements ICommand

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function
    Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' A path that does not exist makes Process.Start throw instead of opening anything.
        Process.Start(CType(parameter, ArchiveViewModel).DestinationFolder)
    End Sub
End Class
