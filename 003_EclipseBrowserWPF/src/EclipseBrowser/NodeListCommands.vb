Namespace EclipseBrowser

    ''' <summary>
    ''' Parameter: the parent EclipseNodeTreeViewModel, else the selected tree node.
    ''' </summary>
    Friend Class CreateNodeCommand
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        ''' <summary>
        ''' Never raised, so bound controls keep the enabled state from CanExecute, which is always
        ''' True.
        ''' </summary>
        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' Set only in the constructor, so each node type to be created needs its own instance of
        ''' this command.
        ''' </summary>
        Private MyNodeType As EclipseNodeType

        Public Sub New(ByVal nodeType As EclipseNodeType)
            MyNodeType = nodeType
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' A parameter of any other type, including Nothing, falls back to the selected tree
            ' node; if nothing is selected either, the command does nothing.
            Dim mParent As EclipseNodeTreeViewModel = If(TryCast(parameter, EclipseNodeTreeViewModel), EclipseNodeTreeViewModel.CurrentlySelectedTreeNode)
            If mParent Is Nothing Then Exit Sub
            Try
                ' An exception from creating the child is shown in a message box and not rethrown.
                mParent.CreateNewChild(MyNodeType)
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message, "Create Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: a folder path, or a node whose path is opened.
    ''' </summary>
    Friend Class OpenExplorerCommand
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' A node is turned into its NodePath. Anything else goes through CStr, so Nothing
            ' becomes an empty string and an object that cannot convert throws inside the Try.
            If TypeOf parameter Is EclipseNodeViewModelBaseClass Then parameter = DirectCast(parameter, EclipseNodeViewModelBaseClass).NodePath
            Try
                ' The path is wrapped in double quotes so that explorer.exe gets a path with
                ' spaces as one argument: C:\My Data is passed as "C:\My Data".
                Process.Start("explorer.exe", """" & CStr(parameter) & """")
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message, "Explorer Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Parameter: the node whose list is exported, else the selected tree node. Search results
    ''' export themselves; other lists give a header row and one row per shown node (the marked
    ''' nodes while their list is shown) in the shown columns.
    ''' </summary>
    Friend MustInherit Class ExportListCommandBase
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Protected MustOverride ReadOnly Property ToExcel As Boolean

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' As in CreateNodeCommand, a parameter of another type falls back to the selected tree
            ' node, and with neither the export does nothing.
            Dim mNode As EclipseNodeTreeViewModel = If(TryCast(parameter, EclipseNodeTreeViewModel), EclipseNodeTreeViewModel.CurrentlySelectedTreeNode)
            If mNode Is Nothing Then Exit Sub
            ' Search containers build their own export from ToExcel and skip the grid below. The
            ' call sits outside the Try, so its errors are not shown by this method's message box.
            If TypeOf mNode Is EclipseNodeSearchContainerViewModel Then
                DirectCast(mNode, EclipseNodeSearchContainerViewModel).ExportASCIIOrExcel(ToExcel)
                Exit Sub
            End If
            Try
                ' Columns come from the shared collection of the list now on screen, not from
                ' mNode, so the export follows the visible grid. Cast throws if an entry is not an
                ' EclipseColumnViewModel.
                Dim mColumns = GridViewColumnCollectionBehaviour.CurrentColumns.SourceCollection.Cast(Of EclipseColumnViewModel).ToList
                ' While the marked-nodes list is shown, its nodes replace mNode's children as the
                ' rows.
                Dim mRows = If(CurrentBrowser.ShowMarkedNodesList, EclipseNodeViewModel.CurrentMarkedNodesCollection, mNode.ListViewChildren)
                ' VB bounds are upper indices. Row 0 holds headers and rows 1 to Count hold nodes,
                ' so 3 nodes and 4 columns give bounds (3, 3), a 4 by 4 array. With no columns the
                ' second bound is -1, an empty dimension.
                Dim mValues(mRows.Count, mColumns.Count - 1) As Object
                For J As Integer = 0 To mColumns.Count - 1
                    mValues(0, J) = mColumns(J).HeaderText
                    For I As Integer = 1 To mRows.Count
                        mValues(I, J) = CellText(mRows(I - 1), mColumns(J))
                    Next
                Next
                If ToExcel Then ExportArrayToExcel(mValues) Else ExportArrayToASCII(mValues)
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Gives the export's text for one cell. Name, dates and path come from fixed node
        ''' properties, static columns from StaticData at the column's Key, and every other display
        ''' type from MetaData.
        ''' </summary>
        Private Function CellText(ByVal node As EclipseNodeViewModel, ByVal col As EclipseColumnViewModel) As String
            Select Case col.BaseType.DisplayType
                Case "CELLTYPE_Filename" : Return node.Name
                ' Dates use ToString in the current culture, so the exported text depends on the
                ' machine's settings.
                Case "CELLTYPE_Created" : Return node.Created.ToString
                Case "CELLTYPE_Modified" : Return node.Modified.ToString
                Case "CELLTYPE_Path", "CELLTYPE_MarkedNodeFilepath" : Return node.NodePath
                Case "CELLTYPE_StaticData"
                    ' A missing key gives an empty string. A string array is joined with ", ", as
                    ' CellConverter does for the grid.
                    Dim value = If(node.StaticData.ContainsKey(col.Key), node.StaticData(col.Key), "")
                    Return If(TypeOf value Is String(), String.Join(", ", DirectCast(value, String())), value.ToString)
                Case Else
                    ' Looked up by MetaDataKey, not Key; a missing entry gives an empty string.
                    Dim shown = node.MetaData
                    Return If(shown.ContainsKey(col.MetaDataKey), shown(col.MetaDataKey), "")
            End Select
        End Function

    End Class

    ''' <summary>
    ''' The two subclasses differ only in ToExcel. It picks the writer at the end of Execute and is
    ''' handed on to search containers.
    ''' </summary>
    Friend Class ExportExcelCommand
        Inherits ExportListCommandBase

        Protected Overrides ReadOnly Property ToExcel As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Routes the same array to ExportArrayToASCII.
    ''' </summary>
    Friend Class ExportASCIICommand
        Inherits ExportListCommandBase

        Protected Overrides ReadOnly Property ToExcel As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The column-header menu: parameter is the column type chosen (for Remove, the column itself).
    ''' They edit the shown list's columns, GridViewColumnCollectionBehaviour.CurrentColumns.
    ''' </summary>
    Friend Class AddColumnCommand
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' The column whose header menu was opened; the chosen column is inserted after it.
        ''' </summary>
        Private MyColumn As EclipseColumnViewModel

        Public Sub New(ByVal col As EclipseColumnViewModel)
            MyColumn = col
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' DirectCast throws if the parameter is not an EclipseColumnViewModel. The column
            ' commands have no Try, so such errors are not caught here.
            GridViewColumnCollectionBehaviour.CurrentColumns.InsertAfter(MyColumn, DirectCast(parameter, EclipseColumnViewModel))
        End Sub

    End Class

    Friend Class SelectColumnCommand
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        ''' <summary>
        ''' The column whose header menu was opened; it is replaced by the chosen column.
        ''' </summary>
        Private MyColumn As EclipseColumnViewModel

        Public Sub New(ByVal col As EclipseColumnViewModel)
            MyColumn = col
        End Sub

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            GridViewColumnCollectionBehaviour.CurrentColumns.Replace(MyColumn, DirectCast(parameter, EclipseColumnViewModel))
        End Sub

    End Class

    Friend Class RemoveColumnCommand
        Implements System.Windows.Input.ICommand

        Public Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged

        Public Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            ' The column to remove arrives as the parameter, so this command keeps no state and
            ' one instance can serve any header.
            GridViewColumnCollectionBehaviour.CurrentColumns.Remove(DirectCast(parameter, EclipseColumnViewModel))
        End Sub

    End Class

End Namespace
