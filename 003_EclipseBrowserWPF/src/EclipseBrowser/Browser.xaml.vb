Imports System.Collections.ObjectModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace EclipseBrowser

    ''' <summary>
    ''' The data browser: folder tree, node list and search panel. The events tell a host program
    ''' what happens to the nodes.
    ''' </summary>
    Public Class Browser

        ''' <summary>
        ''' EditData and NodeCreated reach handlers on the UI thread through their Raise helpers;
        ''' the other events are raised on whichever thread calls their helper.
        ''' </summary>
        Public Event EditData(nodeID As Integer, section As String, subSection As String, key As String)
        Public Event NodeCreated(stereotype As String, nodeID As Integer)
        Public Event EditNode(stereotype As String, nodeID As Integer)
        Public Event NewActiveNode(stereotype As String, nodeID As Integer)
        Public Event NewSelectedNode(nodeID As Integer)
        Public Event NodeRenamed(nodeID As Integer, oldName As String)
        Public Event DeletingNode(nodeID As Integer)

        ''' <summary>
        ''' Shared by all browsers, so node and file types and search schemes load only once per
        ''' process, in the first Browser constructed.
        ''' </summary>
        Private Shared MyTypesLoaded As Boolean = False
        ''' <summary>
        ''' Holds one root per ready drive, rebuilt by InitTreeView and bound as the tree's
        ''' ItemsSource.
        ''' </summary>
        Private MyRoots As New ObservableCollection(Of EclipseNodeTreeViewModel)
        ''' <summary>
        ''' Every 200 ms its Tick runs CheckForSubNodes, which drains
        ''' TreeNodesNeedingCheckForSubNodes on the UI thread.
        ''' </summary>
        Private MySubNodeTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}
        ''' <summary>
        ''' Holds the last search that started successfully; CancelSearch_Click and
        ''' ShowSearchProgress both read it.
        ''' </summary>
        Private MySearch As CurrentSearchViewModel
        ''' <summary>
        ''' RunSearch_Click refuses to start another search while this task has not completed.
        ''' </summary>
        Private MySearchTask As Threading.Tasks.Task
        ''' <summary>
        ''' Started by RunSearch_Click and polled every 250 ms; ShowSearchProgress stops it once the
        ''' task has completed.
        ''' </summary>
        Private MySearchTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(250)}
        ''' <summary>
        ''' Queue of tree nodes whose sub-nodes still need checking; CheckForSubNodes reads and
        ''' empties it on each timer tick.
        ''' </summary>
        Friend ReadOnly TreeNodesNeedingCheckForSubNodes As New List(Of EclipseNodeViewModel)

        Public Sub New()
            InitializeComponent()
            ' Registers this instance as the global browser, so a later Browser replaces it.
            Globals.CurrentBrowser = Me
            InitImages()
            ' The guard is shared, so a second browser reuses the loaded types and schemes instead
            ' of reading the settings again.
            If Not MyTypesLoaded Then
                NodeAndFileTypes.LoadEclipseNodeAndFileTypes(XMLDefaults.GlobalSettingsXML)
                Globals.InitSearchSchemes()
                MyTypesLoaded = True
            End If
            ' Bound only after the types and schemes exist, so both boxes start out filled.
            SchemeBox.ItemsSource = Globals.SearchSchemes
            ReturnTypeBox.ItemsSource = NodeAndFileTypes.EclipseNodeTypes
            DataTree.ItemsSource = MyRoots
            GridViewColumns.SetDisplayMarkedNodePath(NodeGridView, False)
            InitTreeView()
            ' Falls back to the current database's folder when no folder was saved; if both are
            ' empty, SetCurrentFolder returns without doing anything.
            Dim folder = SharedPreferencesViewModel.CurrentFolder
            If String.IsNullOrEmpty(folder) AndAlso SharedPreferencesViewModel.CurrentDB IsNot Nothing Then folder = SharedPreferencesViewModel.CurrentDB.FolderPath
            SetCurrentFolder(folder, True)
            ' The first read of CurrentMarkedNodes loads the marked nodes from file.
            Dim marks = EclipseNodeViewModel.CurrentMarkedNodes
            AddHandler MySubNodeTimer.Tick, AddressOf CheckForSubNodes
            MySubNodeTimer.Start()
            AddHandler MySearchTimer.Tick, AddressOf ShowSearchProgress
            ' Cleanup is hooked to dispatcher shutdown, so it runs once when the application's UI
            ' thread ends, not each time the control leaves the tree.
            AddHandler Dispatcher.ShutdownStarted, AddressOf Browser_Unloaded
            ' Saved pixel widths are used as star weights, so only their ratio matters: 300 and
            ' 900 give the tree a quarter of the space.
            TreeColumn.Width = New GridLength(My.Settings.TreeViewWidth, GridUnitType.Star)
            ListColumn.Width = New GridLength(My.Settings.ListViewWidth, GridUnitType.Star)
            ' Going through the setter applies the saved visibility to the tree column, the pane
            ' and the splitter together.
            TreeViewVisible = My.Settings.TreeViewVisible
        End Sub

        ''' <summary>
        ''' Every image the settings name is one shared blank placeholder.
        ''' </summary>
        Private Shared Sub InitImages()
            ' Creates the placeholder only on the first call; later calls find it set and return.
            If UnknownImage IsNot Nothing Then Return
            UnknownImage = New DrawingImage
            ' Collects every Image and MultiImage attribute value from the NodeType and FileImage
            ' elements of the global settings.
            Dim names = From a In GlobalSettingsXML.<NodeTypes>.<NodeType>.Concat(GlobalSettingsXML.<FileImages>.<FileImage>).Attributes
                        Where a.Name = "Image" OrElse a.Name = "MultiImage" Select a.Value
            ' Three fixed names are added to the names from the settings; a duplicate name just
            ' assigns the same entry again.
            For Each imageName In names.Concat({"CheckBoxes24", "Erase24", "Search16"})
                ImageSources(imageName) = UnknownImage
            Next
        End Sub

        Private Sub Browser_Unloaded(sender As Object, e As EventArgs)
            ' Stops the watchers of every root, signals any running search to cancel, then saves
            ' the widths and the settings.
            For Each root In MyRoots
                root.StopFileWatchers()
            Next
            ' Called with Nothing arguments, since the handler reads neither of them.
            CancelSearch_Click(Nothing, Nothing)
            ' Widths are saved only while the tree is shown, so the widths saved while it was last
            ' visible survive a session that ends with it hidden.
            If TreeViewVisible Then SaveWidths()
            My.Settings.Save()
        End Sub

        ''' <summary>
        ''' Back and forward select through SelectMe, which skips the tree node's IsSelected override.
        ''' </summary>
        Private Sub DataTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
            ' TryCast gives Nothing for items of any other type; only a selected node other than
            ' CurrentlySelectedTreeNode is made active.
            Dim node = TryCast(e.NewValue, EclipseNodeTreeViewModel)
            If node IsNot Nothing AndAlso node.IsSelected AndAlso node IsNot EclipseNodeTreeViewModel.CurrentlySelectedTreeNode Then RaiseNewActiveNodeEvent(node)
        End Sub

        Private Sub SaveWidths()
            ' A pane under 1 pixel wide, whether collapsed or not laid out yet, would store a zero
            ' star weight and stay hidden on restore, so nothing is saved.
            If TreeColumn.ActualWidth < 1 OrElse ListColumn.ActualWidth < 1 Then Return
            ' CInt rounds to the nearest whole pixel, which is enough for a star weight.
            My.Settings.TreeViewWidth = CInt(TreeColumn.ActualWidth)
            My.Settings.ListViewWidth = CInt(ListColumn.ActualWidth)
        End Sub

        Public Property TreeViewVisible As Boolean
            Get
                ' Backed by My.Settings, so the value persists across sessions once the settings
                ' are saved on shutdown.
                Return My.Settings.TreeViewVisible
            End Get
            Set(value As Boolean)
                ' Widths are taken before hiding, while the pane still has its real size.
                If Not value AndAlso TreePane.IsVisible Then SaveWidths()
                My.Settings.TreeViewVisible = value
                ' Showing restores the stored star weight; hiding gives the column a width of 0.
                TreeColumn.Width = If(value, New GridLength(My.Settings.TreeViewWidth, GridUnitType.Star), New GridLength(0))
                TreePane.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
                Splitter.Visibility = TreePane.Visibility
            End Set
        End Property

        Public Property ShowMarkedNodesList As Boolean
            Get
                Return MarkedListToggle.IsChecked
            End Get
            Set(value As Boolean)
                MarkedListToggle.IsChecked = value
            End Set
        End Property

        Private Sub MarkedListToggle_Changed(sender As Object, e As RoutedEventArgs)
            ' Marked mode shows the shared marked-node collection; otherwise the list is rebound
            ' to the ListViewChildren path of its DataContext, which replaces the fixed
            ' collection.
            If ShowMarkedNodesList Then
                NodeList.ItemsSource = EclipseNodeViewModel.CurrentMarkedNodesCollection
            Else
                NodeList.SetBinding(ItemsControl.ItemsSourceProperty, "ListViewChildren")
            End If
            ' With the mode set, the columns show each node's path only while the marked list is
            ' shown.
            GridViewColumns.SetDisplayMarkedNodePath(NodeGridView, ShowMarkedNodesList)
        End Sub

        ''' <summary>
        ''' GridViewColumns rebuilds the columns on any change of this flag and reads the node's own
        ''' DisplaySearchPath, so the flag is only flipped.
        ''' </summary>
        Private Sub SearchPathBox_Click(sender As Object, e As RoutedEventArgs)
            GridViewColumns.SetDisplaySearchPath(NodeGridView, Not GridViewColumns.GetDisplaySearchPath(NodeGridView))
        End Sub

        Public WriteOnly Property ProgressbarPercentage As Integer
            Set(value As Integer)
                ' BeginInvoke lets any thread set the value; the bar changes later, in the order
                ' the calls were made.
                Dispatcher.BeginInvoke(Sub() Progressbar.Value = value)
            End Set
        End Property

        Public WriteOnly Property DeletionbarPercentage As Integer
            Set(value As Integer)
                ' The value is set directly without the dispatcher, so callers must already be on
                ' the UI thread.
                DeletionBar.Value = value
            End Set
        End Property

        ''' <summary>
        ''' One root per ready drive; may be called from a timer thread.
        ''' </summary>
        Public Sub InitTreeView()
            ' Called off the UI thread, the method runs itself synchronously on the dispatcher and
            ' returns once that run has finished.
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.Invoke(New Action(AddressOf InitTreeView))
                Return
            End If
            ' The old roots' watchers are stopped before the roots are dropped from the
            ' collection.
            For Each root In MyRoots
                root.StopFileWatchers()
            Next
            MyRoots.Clear()
            For Each drive In IO.DriveInfo.GetDrives()
                ' Drives that are not ready get no root, so they are absent until the next
                ' rebuild.
                If drive.IsReady Then MyRoots.Add(New EclipseNodeTreeViewModel(Nothing, New EclipseNodeFolderEntry(drive.RootDirectory.FullName, Nothing, Nothing, drive.DriveType)))
            Next
        End Sub

        ''' <summary>
        ''' Expands the tree down to the folder, and selects it when asked.
        ''' </summary>
        Public Sub SetCurrentFolder(path As String, selectFolder As Boolean)
            If String.IsNullOrEmpty(path) Then Return
            ' Matching ignores case and a trailing backslash: C:\Data\Run1\ becomes c:\data\run1.
            Dim target = path.TrimEnd("\"c).ToLower
            Dim children As IEnumerable = MyRoots
            Dim found As EclipseNodeTreeViewModel = Nothing
            ' Each pass takes the first child that is not a search container and whose path equals
            ' the target or prefixes it at a backslash, expands it and descends; c:\data\run1
            ' matches root C:\ (trimmed to c:), then c:\data, then itself, which ends the loop.
            Do
                Dim match As EclipseNodeTreeViewModel = Nothing
                For Each node As EclipseNodeTreeViewModel In children
                    Dim p = node.NodePath.TrimEnd("\"c).ToLower
                    ' Requiring a backslash after the prefix stops c:\data from matching a target
                    ' inside c:\data2.
                    If Not node.IsSearchContainer AndAlso p <> "" AndAlso (target = p OrElse target.StartsWith(p & "\")) Then
                        match = node
                        Exit For
                    End If
                Next
                ' When no child matches at some level, the descent stops and the deepest match
                ' found so far is used.
                If match Is Nothing Then Exit Do
                found = match
                found.IsExpanded = True
                children = found.TreeViewChildren
            Loop Until found.NodePath.TrimEnd("\"c).ToLower = target
            ' Nothing is selected when even no root matched; otherwise only the deepest match is
            ' selected.
            If found IsNot Nothing AndAlso selectFolder Then found.IsSelected = True
        End Sub

        Friend Function GetEclipseNodeViewModelFromMetaDataFilePath(path As String) As EclipseNodeViewModel
            ' Asks each root in turn and returns the first hit, or Nothing when no root has the
            ' path.
            For Each root In MyRoots
                Dim node = root.GetEclipseNodeViewModelFromMetaDataFilePath(path)
                If node IsNot Nothing Then Return node
            Next
            Return Nothing
        End Function

        Friend Sub SelectNodeInTree(node As EclipseNodeTreeViewModel)
            ' Deferred through the dispatcher, so the selection happens after the current UI work
            ' and can be requested from any thread.
            If node IsNot Nothing Then Dispatcher.BeginInvoke(Sub() node.IsSelected = True)
        End Sub

        ''' <summary>
        ''' Runs after the caller's reload, when a new node is queued in NodeToBeRenamed.
        ''' </summary>
        Friend Sub ScrollIntoView(node As EclipseNodeViewModel)
            Dispatcher.BeginInvoke(Sub()
                                       NodeList.ScrollIntoView(node)
                                       ' Only the node queued for renaming enters name editing;
                                       ' clearing NodeToBeRenamed first keeps a later scroll from
                                       ' starting the edit again.
                                       If NodeToBeRenamed Is node Then
                                           NodeToBeRenamed = Nothing
                                           node.IsSelectedInList = True
                                           node.StartEditingMetaData.Execute(NodeNameMetaDataKey)
                                       End If
                                   End Sub)
        End Sub

        Private Sub CheckForSubNodes(sender As Object, e As EventArgs)
            ' The queue is copied and cleared before processing, so nodes queued during the loop
            ' wait for the next tick instead of changing the list being read.
            Dim nodes = TreeNodesNeedingCheckForSubNodes.ToArray
            TreeNodesNeedingCheckForSubNodes.Clear()
            For Each node In nodes
                If Not node.HasSubNodes Then node.ClearDummy()
            Next
        End Sub

        Public Sub ShowAboutBox()
            Dim about As New AboutBox
            about.ShowDialog()
        End Sub

        ''' <summary>
        ''' Hands the selected report's folder and the Fusion file to the Polygon-to-Fusion adapter.
        ''' </summary>
        Public Sub ExportFusion()
            Try
                ' Takes the first node with the report stereotype in the list selection; without
                ' one nothing happens, and with no tree node selected the exception is caught
                ' below.
                Dim report = EclipseNodeTreeViewModel.CurrentlySelectedTreeNode.ListViewSelection.Find(Function(n) n.Stereotype = ST_Report)
                If report Is Nothing Then Return
                ' The adapter path is resolved on first use and reused on later calls.
                If String.IsNullOrEmpty(ReportPolygonReportToFusionPath) Then InitializeFusion()
                ' Both paths are wrapped in quotes, so spaces in a path stay inside a single
                ' argument.
                Process.Start(ReportPolygonReportToFusionPath, """" & report.NodePath & """ """ & SharedPreferencesViewModel.FusionFile & """")
            Catch ex As Exception
                ' Any failure, from the lookup or from starting the process, is shown in a message
                ' box and not passed on.
                MessageBox.Show("Error: " & ex.Message, "Export to Fusion", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Also called from the archive worker, so the event is raised on the UI thread.
        ''' </summary>
        Friend Sub RaiseEditDataEvent(nodeID As Integer, section As String, subSection As String, key As String)
            ' On the UI thread the handlers run before the method returns; otherwise the event is
            ' queued and the caller does not wait for it.
            If Dispatcher.CheckAccess() Then
                RaiseEvent EditData(nodeID, section, subSection, key)
            Else
                Dispatcher.BeginInvoke(Sub() RaiseEvent EditData(nodeID, section, subSection, key))
            End If
        End Sub

        ''' <summary>
        ''' Also called from search threads, so the event is raised on the UI thread.
        ''' </summary>
        Friend Sub RaiseNodeCreated(node As EclipseNodeBaseClass)
            If Dispatcher.CheckAccess() Then
                ' When queued, Stereotype and ID are read from the captured node as the queued
                ' call runs, not when it is queued.
                RaiseEvent NodeCreated(node.Stereotype, node.ID)
            Else
                Dispatcher.BeginInvoke(Sub() RaiseEvent NodeCreated(node.Stereotype, node.ID))
            End If
        End Sub

        Friend Sub RaiseEditNodeEvent(stereotype As String, nodeID As Integer)
            ' No dispatching here, so handlers run on the calling thread.
            RaiseEvent EditNode(stereotype, nodeID)
        End Sub

        ''' <summary>
        ''' The selected tree node becomes the list's node.
        ''' </summary>
        Friend Sub RaiseNewActiveNodeEvent(node As EclipseNodeTreeViewModel)
            ' The list pane and the grid columns follow every tree node, but only node types that
            ' can be active change ActiveNode and notify the host.
            ListPane.DataContext = node
            GridViewColumns.SetCurrentTreeNode(NodeGridView, node)
            If node.NodeType.CanBeActiveNode Then
                ActiveNode = node.EclipseNode(node.EclipseNodeID)
                RaiseEvent NewActiveNode(node.Stereotype, node.EclipseNodeID)
            End If
        End Sub

        Friend Sub RaiseNewSelectedNodeEvent(nodeID As Integer)
            ' Raised on the calling thread, without the dispatcher.
            RaiseEvent NewSelectedNode(nodeID)
        End Sub

        Friend Sub RaiseNodeRenamed(nodeID As Integer, oldName As String)
            ' oldName lets handlers match the node against the name it had before the change.
            RaiseEvent NodeRenamed(nodeID, oldName)
        End Sub

        Friend Sub RaiseDeletingNode(nodeID As Integer)
            ' Raised on the calling thread; handlers run before the caller goes on.
            RaiseEvent DeletingNode(nodeID)
        End Sub

#Region "List"
        Private Sub NodeItem_DoubleClick(sender As Object, e As MouseButtonEventArgs)
            Dim node As EclipseNodeViewModel = DirectCast(sender, ListViewItem).DataContext
            ' A double click while a cell is being edited is left to the editor; otherwise the
            ' node's open command runs.
            If node.CurrentlyEditingMetaDataKey = "" Then node.OpenThisNode.Execute(node)
        End Sub

        Private Sub NodeItem_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
            Dim item = DirectCast(sender, ListViewItem)
            Dim node As EclipseNodeViewModel = item.DataContext
            ' The items are chosen each time the menu opens, since the marked list and the folder
            ' list offer different items for the same node.
            item.ContextMenu.ItemsSource = If(ShowMarkedNodesList, node.MarkedListContextMenuItems, node.ContextMenuItems)
        End Sub

        Private Sub Header_Click(sender As Object, e As RoutedEventArgs)
            Dim header = TryCast(e.OriginalSource, GridViewColumnHeader)
            ' Clicks whose source is not a column header, clicks on the filler header that has no
            ' column, and clicks with no tree node selected are all ignored.
            If header Is Nothing OrElse header.Column Is Nothing OrElse EclipseNodeTreeViewModel.CurrentlySelectedTreeNode Is Nothing Then Return
            EclipseNodeTreeViewModel.CurrentlySelectedTreeNode.SortChildrenByColumn(GridViewColumns.GetColumnViewModel(header.Column))
        End Sub

        Private Sub Header_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
            Dim header = DirectCast(sender, GridViewColumnHeader)
            If header.Column Is Nothing Then
                ' A header without a column gets no menu, and marking the event handled keeps the
                ' empty menu from opening.
                e.Handled = True
            Else
                header.ContextMenu.ItemsSource = GridViewColumns.GetColumnViewModel(header.Column).ColumnShortcutMenu
            End If
        End Sub

        Private Sub MainMenu_Click(sender As Object, e As RoutedEventArgs)
            Dim menu = DirectCast(sender, Button).ContextMenu
            ' The menu is filled and placed at the button on every click, so it always shows the
            ' current main menu.
            menu.ItemsSource = EclipseNodeViewModel.MainMenu
            menu.PlacementTarget = DirectCast(sender, Button)
            menu.IsOpen = True
        End Sub

        ''' <summary>
        ''' A click on a metadata cell of a selected row starts editing it.
        ''' </summary>
        Private Sub MetaDataCell_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            Dim cell = DirectCast(sender, FrameworkElement)
            Dim node As EclipseNodeViewModel = cell.DataContext
            ' Only a single click on a row that is already selected starts editing, so the first
            ' click selects the row and a later one edits the cell.
            If node.IsSelectedInList AndAlso e.ClickCount = 1 Then node.StartEditingMetaData.Execute(CellColumn(cell).MetaDataKey)
        End Sub

        Private Shared Function CellColumn(element As FrameworkElement) As EclipseColumnViewModel
            ' The cell's column view model is the Tag of its templated parent; a cell without such
            ' a parent fails the cast.
            Return DirectCast(DirectCast(element.TemplatedParent, FrameworkElement).Tag, EclipseColumnViewModel)
        End Function

        Private Sub ValueList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim box = DirectCast(sender, ComboBox)
            ' Acts only on a pick from an open drop-down, so selection changes made while binding
            ' write nothing.
            If Not box.IsDropDownOpen OrElse box.SelectedItem Is Nothing Then Return
            Dim node As EclipseNodeViewModel = box.DataContext
            ' Editing is started on the column's key and stopped at once with the picked item,
            ' committing it in one step.
            node.StartEditingMetaData.Execute(CellColumn(box).MetaDataKey)
            node.StopEditingMetaData.Execute(box.SelectedItem)
        End Sub

        Private Sub EditBox_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            Dim box = DirectCast(sender, TextBox)
            ' Deferred to input priority so that focus and select-all take effect once the box has
            ' been shown.
            If box.IsVisible Then Dispatcher.BeginInvoke(Sub()
                                                             box.Focus()
                                                             box.SelectAll()
                                                         End Sub, DispatcherPriority.Input)
        End Sub

        Private Sub EditBox_KeyDown(sender As Object, e As KeyEventArgs)
            Dim box = DirectCast(sender, TextBox)
            ' Enter commits the text; Escape clears the editing key, which ends the edit without
            ' committing.
            If e.Key = Key.Enter Then
                CommitEdit(box)
            ElseIf e.Key = Key.Escape Then
                DirectCast(box.DataContext, EclipseNodeViewModel).CurrentlyEditingMetaDataKey = ""
            End If
        End Sub

        Private Sub EditBox_LostFocus(sender As Object, e As RoutedEventArgs)
            ' CommitEdit's visibility and key checks skip the commit when editing has already
            ' ended, for example after Escape.
            CommitEdit(DirectCast(sender, TextBox))
        End Sub

        Private Sub CommitEdit(box As TextBox)
            Dim node As EclipseNodeViewModel = box.DataContext
            If box.IsVisible AndAlso node.CurrentlyEditingMetaDataKey <> "" Then node.StopEditingMetaData.Execute(box.Text)
        End Sub
#End Region

#Region "Search"
        Private ReadOnly Property SelectedScheme As SearchQueryViewModel
            Get
                ' Nothing when no item is selected or the selected item is not a
                ' SearchQueryViewModel.
                Return TryCast(SchemeBox.SelectedItem, SearchQueryViewModel)
            End Get
        End Property

        Private Sub NewScheme_Click(sender As Object, e As RoutedEventArgs)
            ' The new scheme becomes the selection at once.
            SchemeBox.SelectedItem = Globals.AddNewSearchScheme()
        End Sub

        Private Sub DeleteScheme_Click(sender As Object, e As RoutedEventArgs)
            If SelectedScheme IsNot Nothing Then Globals.DeleteSearchScheme(SelectedScheme)
        End Sub

        Private Sub SaveScheme_Click(sender As Object, e As RoutedEventArgs)
            Dim scheme = SelectedScheme
            If scheme Is Nothing Then Return
            Dim nameWindow As New EnterText With {.Title = "Search scheme name", .SchemeName = scheme.Name}
            nameWindow.ShowDialog()
            ' Cancel or an empty name leaves the scheme unchanged and unsaved.
            If Not nameWindow.OKClicked OrElse String.IsNullOrEmpty(nameWindow.SchemeName) Then Return
            scheme.Name = nameWindow.SchemeName
            scheme.Save()
        End Sub

        ''' <summary>
        ''' Searches the selected folder (for a results node, its folder) on a worker thread; the
        ''' timer shows the progress and adds the results.
        ''' </summary>
        Private Sub RunSearch_Click(sender As Object, e As RoutedEventArgs)
            Dim node = EclipseNodeTreeViewModel.CurrentlySelectedTreeNode
            ' A finished task is simply replaced; only a search that is still running blocks a new
            ' one.
            If SelectedScheme Is Nothing OrElse node Is Nothing OrElse (MySearchTask IsNot Nothing AndAlso Not MySearchTask.IsCompleted) Then Return
            If node.ContainsSearchResults Then node = node.Parent
            Dim search As CurrentSearchViewModel
            ' Building the search can throw; the error is shown and no search starts.
            Try
                search = New CurrentSearchViewModel(node, SelectedScheme)
            Catch ex As Exception
                MessageBox.Show("Error: " & ex.Message, "Search Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            ' MySearch is set only after construction succeeds, so a failed start leaves the
            ' previous search for cancel and progress.
            MySearch = search
            search.SelectSearchNode()
            GridViewColumns.SetColumnSource(NodeGridView)
            ' The lambda captures the local node and search, so the worker keeps its own
            ' references even if MySearch changes later.
            MySearchTask = Threading.Tasks.Task.Run(Sub() node.Search(search))
            MySearchTimer.Start()
        End Sub

        Private Sub CancelSearch_Click(sender As Object, e As RoutedEventArgs)
            ' Cancelling only sets SearchCancelled; the timer keeps polling until the task reports
            ' that it has completed.
            If MySearch IsNot Nothing Then MySearch.CurrentSearch.SearchCancelled = True
        End Sub

        Private Sub ShowSearchProgress(sender As Object, e As EventArgs)
            ' Completion is read before the values are copied, so the tick that stops the timer
            ' has already copied everything the finished search produced.
            Dim done = MySearchTask.IsCompleted
            Try
                MySearch.SearchResultsViewModel.SearchedNodesCount = MySearch.CurrentSearch.NodeCount
                MySearch.SearchResultsViewModel.AddSearchResults(MySearch.CurrentSearch.Values)
            Catch ex As Exception
            End Try
            ' The timer stops only after a tick that saw the task completed.
            If done Then MySearchTimer.Stop()
        End Sub
#End Region

    End Class

End Namespace
