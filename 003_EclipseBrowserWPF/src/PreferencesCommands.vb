' Provides the WPF ICommand objects used by the preferences windows to add and remove schemes, add
' and remove database files, and save or close a window. The scheme commands work on the
' PreferencesViewModel passed to their constructor. The database commands go through
' Globals.SharedPreferencesViewModel instead. Every command returns True from CanExecute and never
' raises CanExecuteChanged, so bound controls stay enabled. Save and Close take the window itself
' as the parameter and treat its DataContext as the PreferencesViewModel.
Imports System.Windows.Input
Imports System.Windows.Forms
Imports EclipseBrowserWPF.EclipseBrowser

Class AddSchemeCommand : Implements System.Windows.Input.ICommand

    Private MyPVM As PreferencesViewModel
    Public Sub New(ByVal pvm As PreferencesViewModel)
        MyPVM = pvm
    End Sub


    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        If TypeOf (parameter) Is String Then
            Dim SchemeName As String = CType(parameter, String)
            ' A name already found in DBSchemes is refused with an error box, so no duplicate
            ' scheme is created. A parameter that is not a String is ignored without any message.
            If MyPVM.DBSchemes.IndexOf(SchemeName) >= 0 Then
                MessageBox.Show("Name already in use!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                Return
            End If
            ' The new scheme is assigned to the entry currently selected in the list, replacing
            ' that entry's Scheme.
            MyPVM.CurrentlySelectedInList.Scheme = New EclipseDBSchemeViewModel(SchemeName)
        End If
    End Sub
End Class

Class RemoveSchemeCommand : Implements System.Windows.Input.ICommand
    Private MyPVM As PreferencesViewModel
    Public Sub New(ByVal pvm As PreferencesViewModel)
        MyPVM = pvm
    End Sub


    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' The parameter is handed on unchecked, so DeleteScheme decides what happens with Nothing
        ' or an unknown value.
        MyPVM.DeleteScheme(parameter)
    End Sub
End Class

Class AddDBCommand : Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        Try
            Dim fbdialog As New Windows.Forms.FolderBrowserDialog()

            fbdialog.ShowNewFolderButton = True
            fbdialog.Description = "Please specify the root folder of the Database:"
            fbdialog.SelectedPath = Globals.SharedPreferencesViewModel.CurrentFolder

            If (fbdialog.ShowDialog() = Windows.Forms.DialogResult.OK) Then

                ' The database file is named after the chosen folder and placed inside it. For
                ' example, a folder named Sales gives Sales\Sales followed by FILETYPE_ENF.
                Dim TargetPath As String = System.IO.Path.Combine(fbdialog.SelectedPath, System.IO.Path.GetFileName(fbdialog.SelectedPath) & Globals.FILETYPE_ENF)
                ' An empty file is created only when none exists, so an existing database file
                ' keeps its contents and is just registered.
                If Not System.IO.File.Exists(TargetPath) Then
                    System.IO.File.CreateText(TargetPath).Close()
                End If

                Globals.SharedPreferencesViewModel.AddDB(TargetPath)
            End If

        Catch ex As Exception
            ' Any failure in the dialog, the file creation or AddDB is shown as a message instead
            ' of propagating to the caller.
            Windows.Forms.MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class

Class RemoveDBCommand : Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        Globals.SharedPreferencesViewModel.RemoveDB(parameter)
    End Sub
End Class

Class SaveCommand : Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' The parameter must be a ColumnTypeEditWindow. It is converted implicitly, so any other
        ' type fails with a cast exception.
        Dim window As ColumnTypeEditWindow = parameter
        CType(window.DataContext, PreferencesViewModel).Save()
        window.Close()
    End Sub
End Class

Class CloseCommand : Implements System.Windows.Input.ICommand

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ' One command serves two windows. A ColumnTypeEditWindow has its view model reloaded
        ' before closing, while any other parameter is treated as a DataBaseListEditWindow and
        ' closed without a reload.
        Dim window As ColumnTypeEditWindow = TryCast(parameter, ColumnTypeEditWindow)
        If window Is Nothing Then 'DB List Edit
            Dim win2 As DataBaseListEditWindow = parameter
            win2.Close()
            Return
        End If
        CType(window.DataContext, PreferencesViewModel).Reload()
        window.Close()
    End Sub
End Class
