' Commands behind node shortcut-menu entries: export, creating and restoring backups or archives,
' marking, removing backup references and deleting nodes. Most inherit FileCommandBase and receive
' their node or node list at construction, so Execute mostly ignores its parameter;
' DeleteNodeCommand uses it only as the menu item for its confirmation text. CreateArchiveCommand
' and RestoreNodeCommand follow the same order: build an ArchiveWindow and an ArchiveViewModel for
' it, set the mode and destination, call StartCountingFiles, then bind the view model and show the
' window modally. Any exception along the way is reported in a message box.
Imports System.IO
Imports System.Windows

Namespace EclipseBrowser

    Friend Class ExportToFusionCommand
        Implements System.Windows.Input.ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Ignores the parameter and hands the whole export to the browser.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Export to Fusion
            CurrentBrowser.ExportFusion()

        End Sub

#End Region

    End Class

    Friend Class CreateArchiveCommand
        Inherits FileCommandBase
        Implements System.Windows.Input.ICommand

        ''' <summary>
        ''' Chosen at construction and copied onto the view model's BackupIsTrueArchiveIsFalse
        ''' before counting starts.
        ''' </summary>
        Private MyBackupIsTrueArchiveIsFalse As Boolean

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Security against anomalies
            Try
                'Build the create of this Archive command
                Dim mArchiveWindow As New ArchiveWindow
                ' The second constructor argument is True here and False in RestoreNodeCommand;
                ' the window is handed to the view model that will later become its DataContext.
                Dim mArchiveViewModel As New ArchiveViewModel(MyNode, True, mArchiveWindow)

                ' If the view model's constructor left DestinationFolder empty, the parent node's
                ' folder is used instead; a node without a parent then throws at that point and
                ' ends up in the Catch below.
                mArchiveViewModel.BackupIsTrueArchiveIsFalse = MyBackupIsTrueArchiveIsFalse
                ' The constructor filled the backup setting; an archive reads its own folder.
                If String.IsNullOrEmpty(mArchiveViewModel.DestinationFolder) Then mArchiveViewModel.DestinationFolder = MyNode.Parent.NodePath

                'Start this milling....that's all you have to do here :)
                mArchiveViewModel.StartCountingFiles()

                'Now do the XAML
                mArchiveWindow.DataContext = mArchiveViewModel
                ' StartCountingFiles has already run before the window is bound and shown;
                ' ShowDialog blocks until the window closes, so Execute returns only after that.
                mArchiveWindow.ShowDialog()
            Catch ex As Exception
                ' Any failure while building, counting or showing is reported here instead of
                ' escaping to the command source.
                MessageBox.Show("Error: " & ex.Message, "Archive Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Sub

#End Region

        ''' <summary>
        ''' bBackupIsTrueArchiveIsFalse selects the mode; the base constructor keeps the node in
        ''' MyNode.
        ''' </summary>
        Public Sub New(ByVal node As EclipseNodeViewModel, ByVal bBackupIsTrueArchiveIsFalse As Boolean)
            MyBase.New(node)

            MyBackupIsTrueArchiveIsFalse = bBackupIsTrueArchiveIsFalse
        End Sub

    End Class

    Friend Class ClearMarksCommand
        Inherits FileCommandBase
        Implements System.Windows.Input.ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Acts on the node given at construction; the parameter is ignored.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Clears all the marks (if there are any)
            MyNode.ClearMarks()
        End Sub

#End Region

        Public Sub New(ByVal node As EclipseNodeViewModel)
            MyBase.New(node)
        End Sub

    End Class

    Friend Class MarkNodeCommand
        Inherits FileCommandBase
        Implements System.Windows.Input.ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' The single node given at construction is used when present, otherwise the list. The
        ''' marked-node panel is only ever hidden here, once the shared CurrentMarkedNodes list is
        ''' empty; this command never sets ShowMarkedNodesList to True.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Mark the or unmark the node(s)
            If MyNode IsNot Nothing Then
                MyNode.IsMarked = Not MyNode.IsMarked
            Else
                ' Toggling is per node, so a mixed selection is not brought to one state: A marked
                ' and B unmarked become A unmarked and B marked.
                For Each mNode As EclipseNodeViewModel In MyNodes
                    mNode.IsMarked = Not mNode.IsMarked
                Next
            End If

            'If the MarkedNodes List is empty - hide it
            If EclipseNodeViewModel.CurrentMarkedNodes.MarkedNodes.Count = 0 Then CurrentBrowser.ShowMarkedNodesList = False

        End Sub

#End Region

        Public Sub New(ByVal nodes As List(Of EclipseNodeViewModel))
            MyBase.New(nodes)
        End Sub

        Public Sub New(ByVal node As EclipseNodeViewModel)
            MyBase.New(node)
        End Sub

    End Class

    Friend Class RestoreNodeCommand
        Inherits FileCommandBase
        Implements System.Windows.Input.ICommand

        ''' <summary>
        ''' Path of the backup file to restore; when it is empty, Execute fills it from the node's
        ''' PATH metadata value.
        ''' </summary>
        Private MyBackupFilePath As String

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Security against anomalies
            Try
                'Build the create of this Archive command
                If String.IsNullOrEmpty(MyBackupFilePath) Then MyBackupFilePath = MyNode.MetaDataValue("", "PATH")

                Dim mArchiveWindow As New ArchiveWindow
                ' The mode comes from the node itself: a node whose Stereotype is ST_Archived gets
                ' False in BackupIsTrueArchiveIsFalse, and any other node gets True.
                Dim mArchiveViewModel As New ArchiveViewModel(MyNode, False, mArchiveWindow)
                'Set the archive type
                mArchiveViewModel.BackupIsTrueArchiveIsFalse = (MyNode.Stereotype <> ST_Archived)
                ' The stored path is split into its parts, so D:\Store\Pump.zip gives filename
                ' Pump.zip and folder D:\Store.
                mArchiveViewModel.DestinationFilename = Path.GetFileName(MyBackupFilePath)
                mArchiveViewModel.DestinationFolder = Path.GetDirectoryName(MyBackupFilePath)

                'Start this milling....that's all you have to do here :)
                mArchiveViewModel.StartCountingFiles()

                'Now do the XAML
                mArchiveWindow.DataContext = mArchiveViewModel
                ' As in CreateArchiveCommand, counting starts before the modal window is shown,
                ' and Execute waits until the window closes.
                mArchiveWindow.ShowDialog()
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message, "Archive Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Sub

#End Region

        ''' <summary>
        ''' backupFilePath may be empty or Nothing, in which case the node's metadata supplies it
        ''' when Execute runs.
        ''' </summary>
        Public Sub New(ByVal node As EclipseNodeViewModel, ByVal backupFilePath As String)
            MyBase.New(node)

            MyBackupFilePath = backupFilePath
        End Sub

    End Class

    Friend Class DeleteBackupCommand
        Inherits FileCommandBase
        Implements System.Windows.Input.ICommand

        ''' <summary>
        ''' Only its file-name part appears in the confirmation prompt; the full path is what
        ''' RemoveBackupReference receives.
        ''' </summary>
        Private MyBackupFilePath As String

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Any answer other than Yes, including closing the box, leaves everything unchanged.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Are you sure
            If MessageBox.Show("Delete """ & Path.GetFileName(MyBackupFilePath) & """?", "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub

            MyNode.RemoveBackupReference(MyBackupFilePath)

        End Sub

#End Region

        Public Sub New(ByVal node As EclipseNodeViewModel, ByVal backupFilePath As String)
            MyBase.New(node)

            MyBackupFilePath = backupFilePath
        End Sub

    End Class

    Friend Class DeleteNodeCommand
        Inherits FileCommandBase
        Implements System.Windows.Input.ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' An empty list returns before any prompt. One folder anywhere in the selection switches
        ''' to the stronger warning about sub-nodes, while a selection of files only is confirmed
        ''' through AskConfirmation.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Delete a node and all its children
            If MyNodes.Count = 0 Then Exit Sub

            'The confirmation
            Dim mHasFolders As Boolean = False

            For Each mNode As EclipseNodeViewModel In MyNodes
                If mNode.IsFolder Then
                    mHasFolders = True
                End If
            Next mNode

            Dim mResult As Boolean = False
            If mHasFolders Then
                mResult = (MessageBox.Show("Are you sure that you wish to delete?" & System.Environment.NewLine & System.Environment.NewLine & "WARNING: This will also delete ALL sub-nodes of the deleted nodes!", "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes)
            Else
                ' The parameter must be the invoking MenuItem here, because its header becomes the
                ' question text.
                mResult = AskConfirmation(DirectCast(parameter, Controls.MenuItem), "Confirm Delete")
            End If

            'Exit if not
            If mResult = False Then Exit Sub

            'Kill all FileWatchers
            If MyNodes.First.Parent IsNot Nothing Then MyNodes.First.Parent.StopFileWatchers()

            'Iterate through the nodes
            Dim mIndex As Integer = 0
            ' The count is taken once before the loop and is above zero because of the early exit,
            ' so the percentage below never divides by zero.
            Dim mTotalNodes As Integer = MyNodes.Count
            ' Each node first announces its ID to the browser and then deletes itself. Watchers
            ' were stopped above only on the first node's parent, and that same parent is the one
            ' reloaded with ReloadChildrenWithFileWatcher(True) after the loop.
            For Each mNode As EclipseNodeViewModel In MyNodes
                'Show the progress
                CurrentBrowser.RaiseDeletingNode(mNode.EclipseNodeID)

                'Do the delete, this calls RaiseNodeDeleted in EclipseNodeTreeViewModel to refresh the display
                mNode.Delete()

                'Update progress
                mIndex += 1
                ' The / operator divides as Double and CInt rounds, so with 3 nodes the bar reads
                ' 33, 67 and then 100 before being reset to 0 after the loop.
                CurrentBrowser.DeletionbarPercentage = CInt(mIndex * 100 / mTotalNodes)
            Next

            'Kill the deletion progress percent
            CurrentBrowser.DeletionbarPercentage = 0

            'Reload the parent (after a delete, the parent is still a folder so it will have children)
            If MyNodes.First.Parent IsNot Nothing Then MyNodes.First.Parent.ReloadChildrenWithFileWatcher(True)

        End Sub

#End Region

        Public Sub New(ByVal nodes As List(Of EclipseNodeViewModel))
            MyBase.New(nodes)
        End Sub

    End Class

End Namespace
