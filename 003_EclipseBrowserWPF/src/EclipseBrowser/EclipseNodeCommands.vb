' Commands for the node tree: stepping back and forward through the selection history, refreshing
' a node, jumping to its parent, opening a file's shortcut menu and giving a node a type. The two
' history commands share the static LastSelectedTreeViewNodes and NextSelectedTreeViewNodes lists
' of EclipseNodeTreeViewModel and use them as a pair of stacks whose top is the last element. Each
' call moves one node from one list to the other and then selects the new top of the back list.
' Refresh and parent selection act on the node passed as the command parameter, while the
' shortcut-menu and node-type commands also use an object given at construction.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace EclipseBrowser

    ''' <summary>
    ''' Steps back one place in the selection history; the back list's last element is the node
    ''' currently shown as selected.
    ''' </summary>
    Friend Class SelectLastNodeCommand
        Implements ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            ' More than one entry is required because Execute removes the last entry and then
            ' selects the new last one; with a single entry the list would be left empty and .Last
            ' would throw.
            Return (EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.Count > 1)
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Example: back list [A, B, C] and forward list [] become back [A, B] and forward [C], and
        ''' B is selected; SelectNextNodeCommand reverses exactly this move.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Get the last in this list
            EclipseNodeTreeViewModel.NextSelectedTreeViewNodes.Add(EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.Last)

            'Now remove the last item in this list
            EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.RemoveAt(EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.Count - 1)

            'Now select this item
            EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.Last.SelectMe()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Steps forward again through nodes that SelectLastNodeCommand moved onto the forward list.
    ''' </summary>
    Friend Class SelectNextNodeCommand
        Implements ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return (EclipseNodeTreeViewModel.NextSelectedTreeViewNodes.Count > 0)
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Continuing the example, forward [C] moves onto back [A, B] giving [A, B, C], forward
        ''' becomes empty, and C is selected; one forward entry is enough here because the moved
        ''' node itself is the one selected.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Get the last in this list
            EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.Add(EclipseNodeTreeViewModel.NextSelectedTreeViewNodes.Last)

            'Now remove the last item in this list
            EclipseNodeTreeViewModel.NextSelectedTreeViewNodes.RemoveAt(EclipseNodeTreeViewModel.NextSelectedTreeViewNodes.Count - 1)

            'Now select this item
            EclipseNodeTreeViewModel.LastSelectedTreeViewNodes.Last.SelectMe()
        End Sub

#End Region

    End Class

    Friend Class RefreshTreeNodeCommand
        Implements System.Windows.Input.ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Parameters that are not tree nodes, including Nothing, are ignored; for a node, its
        ''' children are reloaded through ReloadChildrenWithFileWatcher with True.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Parameter will be the node 
            If TypeOf parameter Is EclipseNodeTreeViewModel Then
                ' We want to watch to see if these files/folders change
                DirectCast(parameter, EclipseNodeTreeViewModel).ReloadChildrenWithFileWatcher(True)
            End If

        End Sub

#End Region

    End Class

    Friend Class SelectParentNodeCommand
        Implements System.Windows.Input.ICommand

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Parameter will be the node 
            If TypeOf parameter Is EclipseNodeTreeViewModel Then
                ' A root node has no parent, so on the root the command does nothing; otherwise
                ' the selection moves by setting the parent's IsSelected rather than by calling
                ' SelectMe as the history commands do.
                Dim mParent As EclipseNodeTreeViewModel = DirectCast(parameter, EclipseNodeTreeViewModel).Parent
                If mParent IsNot Nothing Then mParent.IsSelected = True
            End If

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Turns a command invocation into a synthetic right-button mouse-up routed from the parameter,
    ''' so handlers reacting to a right-button release on that element run as they would for a real
    ''' right-click.
    ''' </summary>
    Friend Class ShowFileShortcutMenuCommand
        Implements System.Windows.Input.ICommand

        Private MyImage As EclipseFileImage

        Public Sub New(ByVal image As EclipseFileImage)
            MyImage = image
        End Sub

#Region "ICommand"

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Have to hack this to turn it into a right mouse click
            'as MVVM cannot take RightClick seriously as an EventCommandBase
            If parameter Is Nothing Then Exit Sub

            'Do the right mouse click here, clear the left tick
            Dim e As New System.Windows.Input.MouseButtonEventArgs(Mouse.PrimaryDevice, Environment.TickCount, MouseButton.Right) With {.RoutedEvent = Mouse.MouseUpEvent, .Source = parameter}
            ' The event is pushed through the WPF input pipeline instead of being raised directly,
            ' so it is routed like device input; Nothing is rejected above because the event needs
            ' a Source to route from.
            InputManager.Current.ProcessInput(e)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Gives a node a type by writing a metadata file beside it, named after the node and the
    ''' chosen type.
    ''' </summary>
    Friend Class SetNodeTypeCommand
        Implements ICommand

        Private MyNode As EclipseNodeViewModel

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' The parameter must be an EclipseNodeType for the cast to succeed. The file name joins
        ''' the node name, the type's NodeType and the first metadata extension: Name "Pump",
        ''' NodeType "Valve" and extension ".ext" give "Pump.Valve.ext" in the node's NodePath. An
        ''' existing file of that name is left untouched, so repeating the command for the same type
        ''' writes nothing.
        ''' </summary>
        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            'Parameter is the new node type
            Dim mNewType As EclipseNodeType = DirectCast(parameter, EclipseNodeType)

            'Create the metadata file 
            Dim mFilename As String = MyNode.Name & "." & mNewType.NodeType & NodeAndFileTypes.MetaDataFileType.Extensions(0)

            'Don't do this if this already exists
            If System.IO.File.Exists(Path.Combine(MyNode.NodePath, mFilename)) = False Then MyNode.SaveMetadataFile(Path.Combine(MyNode.NodePath, mFilename), mNewType)

        End Sub

        Public Sub New(ByVal node As EclipseNodeViewModel)
            MyNode = node
        End Sub

    End Class

End Namespace
