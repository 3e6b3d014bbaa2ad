Namespace EclipseBrowser

    ''' <summary>
    ''' The commands of a file icon's menu, each bound to the icon's file group.
    ''' </summary>
    Friend MustInherit Class FileGroupCommandBase

        ''' <summary>
        ''' The group this command acts on, fixed at construction; its parent node's NodePath is the
        ''' folder that every file name and path in these commands is resolved against.
        ''' </summary>
        Protected MyFileGroup As EclipseFileGroup

        Protected Sub New(ByVal group As EclipseFileGroup)
            MyFileGroup = group
        End Sub

        ''' <summary>
        ''' The master file is the group's name plus the extension of its Filename, in the parent
        ''' node's folder. For example, folder "C:\p", Name "A" and Ext ".txt" give "C:\p\A.txt".
        ''' Tagged copies are compared against this file.
        ''' </summary>
        Protected ReadOnly Property MasterPath As String
            Get
                Return IO.Path.Combine(MyFileGroup.ParentNode.NodePath, MyFileGroup.Name & MyFileGroup.Filename.Ext)
            End Get
        End Property

        ''' <summary>
        ''' Shared by the commands so that a failed file operation ends in an error box instead of
        ''' an exception reaching the menu binding.
        ''' </summary>
        Protected Sub ShowError(ByVal ex As Exception)
            MessageBox.Show("Error: " & ex.Message, "File Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: a file name of the group, opened through the shell.
    ''' </summary>
    Friend Class OpenFileCommand
        Inherits FileGroupCommandBase
        Implements System.Windows.Input.ICommand

        ''' <summary>
        ''' Always enabled, and CanExecuteChanged is never raised here, so a bound menu item never
        ''' greys out. The same holds for each command in this file.
        ''' </summary>
        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub New(ByVal group As EclipseFileGroup)
            MyBase.New(group)
        End Sub

        ''' <summary>
        ''' The parameter is a bare file name, joined to the node folder. Process.Start on a
        ''' document path lets the shell pick the program associated with its extension, and a
        ''' missing file or missing association is reported through ShowError.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Try
                Process.Start(IO.Path.Combine(MyFileGroup.ParentNode.NodePath, CStr(parameter)))
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: a file name of the group, deleted after a Yes.
    ''' </summary>
    Friend Class DeleteFileCommand
        Inherits FileGroupCommandBase
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub New(ByVal group As EclipseFileGroup)
            MyBase.New(group)
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' Any answer but Yes, including closing the box, returns before the file is touched.
            If MessageBox.Show("Delete """ & CStr(parameter) & """?", "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
            Try
                IO.File.Delete(IO.Path.Combine(MyFileGroup.ParentNode.NodePath, CStr(parameter)))
                ' The group refreshes its file list only after a successful delete, because a
                ' failed Delete jumps straight to the catch.
                MyFileGroup.UpdateFiles()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: an EclipseFileTag. Copies the master file to its tagged name; an existing tagged
    ''' file is not overwritten.
    ''' </summary>
    Friend Class CopyFileCommand
        Inherits FileGroupCommandBase
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub New(ByVal group As EclipseFileGroup)
            MyBase.New(group)
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Try
                ' The cast is inside the Try, so a parameter that is not a tag is reported like a
                ' file error. File.Copy without the overwrite flag throws when the tagged file
                ' already exists, which is how an existing copy is left alone.
                Dim mTarget As String = MyFileGroup.TaggedPath(DirectCast(parameter, EclipseFileTag))
                IO.File.Copy(MasterPath, mTarget)
                ' The new copy is handed to the group so it appears without a full rescan.
                MyFileGroup.AddFile(mTarget)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: an EclipseFileTag. Copies that tagged file over the master after a Yes.
    ''' </summary>
    Friend Class OverwriteMasterCommand
        Inherits FileGroupCommandBase
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub New(ByVal group As EclipseFileGroup)
            MyBase.New(group)
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' Unlike CopyFileCommand, the cast happens before the Try, so a parameter of the wrong
            ' type is not caught by ShowError.
            Dim mTag As EclipseFileTag = DirectCast(parameter, EclipseFileTag)
            If MessageBox.Show("Overwrite """ & IO.Path.GetFileName(MasterPath) & """ with """ & IO.Path.GetFileName(MyFileGroup.TaggedPath(mTag)) & """?", "Confirm Overwrite", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
            Try
                ' The overwrite flag is True here, so the master is replaced. The group is then
                ' handed the master path again so it picks up the changed file.
                IO.File.Copy(MyFileGroup.TaggedPath(mTag), MasterPath, True)
                MyFileGroup.AddFile(MasterPath)
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: an EclipseFileTag. Renames its description and keeps it in the preferences.
    ''' </summary>
    Friend Class ConfigureTagsCommand
        Inherits FileGroupCommandBase
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub New(ByVal group As EclipseFileGroup)
            MyBase.New(group)
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Dim mTag As EclipseFileTag = DirectCast(parameter, EclipseFileTag)
            ' EnterText is used as a generic text prompt. SchemeName starts as the current
            ' description and carries the typed text back after the dialog closes.
            Dim mWindow As New EnterText With {.Title = "Tag description", .SchemeName = mTag.Desc}
            mWindow.ShowDialog()
            ' Cancelling or entering nothing leaves the description as it was.
            If Not mWindow.OKClicked OrElse String.IsNullOrEmpty(mWindow.SchemeName) Then Exit Sub
            mTag.Desc = mWindow.SchemeName
            ' The tag object shows the new text at once. The shared TagMapping entry, keyed by the
            ' tag, keeps the description apart from this tag object.
            SharedPreferencesViewModel.TagMapping(mTag.Tag) = mWindow.SchemeName
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: the row's EclipseNodeViewModel. Opens its file of this image type, or the node in
    ''' its host program when its type names one.
    ''' </summary>
    Friend Class EditFileCommand
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' The image identifies which of the row's file groups this command belongs to, since one
        ''' command exists per image.
        ''' </summary>
        Private MyImage As EclipseFileImage

        Public Sub New(ByVal image As EclipseFileImage)
            MyImage = image
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            Dim mNode As EclipseNodeViewModel = TryCast(parameter, EclipseNodeViewModel)
            If mNode Is Nothing Then Exit Sub
            ' The match is by reference on the file type's image, and the first matching group
            ' wins. A node with no group for this image does nothing.
            Dim mGroup As EclipseFileGroup = mNode.AssociatedFiles.Find(Function(g) g.FileType.FileImage Is MyImage)
            If mGroup Is Nothing Then Exit Sub
            ' When the node's type names a host program, the whole node is opened through it.
            ' Otherwise the group's file name goes to a fresh OpenFileCommand, so the same shell
            ' open and error box apply.
            If mNode.NodeType.OpensInHostApplication IsNot Nothing Then
                mNode.Open()
            Else
                Call New OpenFileCommand(mGroup).Execute(mGroup.Filename.Filename)
            End If
        End Sub

    End Class

End Namespace
