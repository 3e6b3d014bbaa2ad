''' <summary>
''' WPF command that can always run. Execute casts its parameter to SearchQueryEntryViewModel and
''' calls Remove, so any other parameter type throws InvalidCastException. CanExecuteChanged is
''' never raised in this class.
''' </summary>
Friend Class RemoveCommand
    Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        DirectCast(parameter, SearchQueryEntryViewModel).Remove()
    End Sub

End Class
