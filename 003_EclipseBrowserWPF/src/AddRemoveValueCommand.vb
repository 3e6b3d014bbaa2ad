''' <summary>
''' Two commands that pass WPF command calls on to a view model held as Object. AddValue and
''' RemoveValue(parameter) are therefore bound late and resolved at run time, and Execute throws if
''' the object lacks that member. Both report CanExecute as True and never raise CanExecuteChanged,
''' so bound controls stay enabled.
''' </summary>
Class AddValueCommand
    Implements Windows.Input.ICommand
    Dim MyViewModel As Object

    Event CanExecuteChanged As EventHandler Implements Windows.Input.ICommand.CanExecuteChanged

    Sub New(viewModel As Object)
        MyViewModel = viewModel
    End Sub
    Public Function CanExecute(parameter As Object) As Boolean Implements Windows.Input.ICommand.CanExecute
        Return True
    End Function
    Sub Execute(parameter As Object) Implements Windows.Input.ICommand.Execute
        MyViewModel.AddValue()

    End Sub
End Class

Class RemoveValueCommand
    Implements Windows.Input.ICommand
    Dim MyViewModel As Object
    Event CanExecuteChanged As EventHandler Implements Windows.Input.ICommand.CanExecuteChanged

    Sub New(viewModel As Object)
        MyViewModel = viewModel
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements Windows.Input.ICommand.CanExecute
        Return True
    End Function
    Sub Execute(parameter As Object) Implements Windows.Input.ICommand.Execute
        MyViewModel.RemoveValue(parameter)

    End Sub
End Class
