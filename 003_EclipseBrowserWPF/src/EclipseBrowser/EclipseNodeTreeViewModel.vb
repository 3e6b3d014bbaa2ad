' View model for a folder-like node in the browser tree, shown both as a tree item and as the
' owner of a list view. It keeps two child collections that ReloadChildren merges with the model's
' children: a tree collection with only folders and a list collection with every child. Children
' load lazily, because a placeholder child gives the tree an expander and the first expansion
' loads the real children. A FileSystemWatcher per loaded folder feeds events through a 100 ms
' debounce timer, which reloads on the UI dispatcher. Watcher errors start a one-second retry
' timer. Shared fields hold the single selected tree node and the back and forward selection
' history.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO

Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls

Imports System.Timers

Namespace EclipseBrowser

    Friend Class EclipseNodeTreeViewModel
        Inherits EclipseNodeViewModel


        ''' <summary>
        ''' Shared across all nodes, so at most one tree node is selected at a time; the IsSelected
        ''' setter deselects the previous holder before replacing it.
        ''' </summary>
        Public Shared CurrentlySelectedTreeNode As EclipseNodeTreeViewModel = Nothing
        ''' <summary>
        ''' Back-navigation history. The IsSelected setter appends to it unless the node is already
        ''' last, and Delete removes a deleted node from it.
        ''' </summary>
        Shared Property LastSelectedTreeViewNodes As New ObservableCollection(Of EclipseNodeTreeViewModel)
        ''' <summary>
        ''' Forward-navigation history, cleared whenever a new node is appended to
        ''' LastSelectedTreeViewNodes.
        ''' </summary>
        Shared Property NextSelectedTreeViewNodes As New ObservableCollection(Of EclipseNodeTreeViewModel)
        ''' <summary>
        ''' Placeholder put in the tree children of a node whose model reports children, so the tree
        ''' shows an expander before anything is loaded. ReloadChildren and ClearDummy remove it.
        ''' </summary>
        Private Shared ReadOnly DummyChild As New EclipseNodeTreeViewModel
        ''' <summary>
        ''' Every child (files and folders) in the model's order; ReloadChildren reuses entries by
        ''' matching them to model nodes.
        ''' </summary>
        Protected ReadOnly MyListViewChildren As New ObservableCollection(Of EclipseNodeViewModel)
        ''' <summary>
        ''' Folder children in model order, plus any search containers inserted at the front, or
        ''' DummyChild before the first load.
        ''' </summary>
        Protected ReadOnly MyTreeViewChildren As New ObservableCollection(Of EclipseNodeViewModel)
        Dim MyIsExpanded As Boolean = False
        ''' <summary>
        ''' Set when the first expansion requests a load, and cleared again if
        ''' ReloadChildrenWithFileWatcher skips that load.
        ''' </summary>
        Dim MyIsExpandedOnce As Boolean = False
        ''' <summary>
        ''' ID returned by CreateChild; ReloadChildren finds the matching child, scrolls to it,
        ''' hands it to NodeToBeRenamed and resets this to 0.
        ''' </summary>
        Dim MyCreatedNodeID As Integer
        Protected MyFileWatcher As FileSystemWatcher = Nothing
        ''' <summary>
        ''' Debounce timer (100 ms). Each watcher event restarts it, so a burst of events yields one
        ''' reload. Its Elapsed handler (model reload or re-sort only) is fixed when it is created;
        ''' later calls only restart it.
        ''' </summary>
        Protected MyFileWatcherTimer As Timer = Nothing
        ''' <summary>
        ''' One-shot retry timer started by watcher errors; MyErrorWatcherTimerElapsedCount counts
        ''' its retries.
        ''' </summary>
        Protected MyErrorWatcherTimer As Timer = Nothing
        Protected MyErrorWatcherTimerElapsedCount As Integer = 0
        ''' <summary>
        ''' Shared, so only one drive-disconnected dialog is open at a time across all nodes.
        ''' </summary>
        Private Shared MyShowDriveDisconnectedDialog As Boolean = True


        ''' <summary>
        ''' Used only to build DummyChild, which has no parent and no model node.
        ''' </summary>
        Private Sub New()
            MyBase.New(Nothing, Nothing)
        End Sub

        Friend Sub New(ByVal parent As EclipseNodeViewModel, ByVal eclipseNode As EclipseNodeBaseClass)
            MyBase.New(parent, eclipseNode)

            ' Children are not loaded here, only announced through the placeholder.
            If Me.HasChildren Then MyTreeViewChildren.Add(DummyChild)
        End Sub

        ''' <summary>
        ''' Deletes the folder children recursively, then removes this node from the back history
        ''' before the base delete.
        ''' </summary>
        Friend Overrides Sub Delete()
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                node.Delete()
            Next

            Try
                ' Iterates backward so RemoveAt does not shift entries not yet visited.
                For i As Integer = LastSelectedTreeViewNodes.Count - 1 To 0 Step -1
                    If LastSelectedTreeViewNodes(i) Is Me Then
                        LastSelectedTreeViewNodes.RemoveAt(i)
                        ' After the removal the neighbours can be the same node. That duplicate is
                        ' dropped, e.g. [A, Me, A] becomes [A, A] and then [A].
                        If i > 0 AndAlso i < LastSelectedTreeViewNodes.Count AndAlso LastSelectedTreeViewNodes(i - 1) Is LastSelectedTreeViewNodes(i) Then
                            LastSelectedTreeViewNodes.RemoveAt(i)
                            i -= 1
                        End If
                    End If
                Next
            Catch e As Exception

            End Try
            MyBase.Delete()
        End Sub

        ''' <summary>
        ''' Prunes by a case-insensitive prefix test: for a node path C:\Data, the path
        ''' C:\Data\Run1\x continues and C:\Other returns Nothing. Then it checks the base, loads
        ''' children if needed, and searches tree children before list children.
        ''' </summary>
        Friend Overrides Function FindEclipseNodeWithPath(fullPath As String) As EclipseNodeBaseClass
            If MyEclipseNode Is Nothing OrElse Not fullPath.ToLower.StartsWith(MyEclipseNode.NodePath.ToLower) Then
                Return Nothing
            End If
            Dim nodeModel = MyBase.FindEclipseNodeWithPath(fullPath)
            If nodeModel IsNot Nothing Then
                Return nodeModel
            End If
            If Not MyIsExpandedOnce Then
                ' The setter loads the children on first expansion, so a search can load and
                ' expand a whole branch along with its ancestors.
                Me.IsExpanded = True
            End If
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                nodeModel = node.FindEclipseNodeWithPath(fullPath)
                If nodeModel IsNot Nothing Then
                    Return nodeModel
                End If
            Next
            For Each node As EclipseNodeViewModel In MyListViewChildren
                nodeModel = node.FindEclipseNodeWithPath(fullPath)
                If nodeModel IsNot Nothing Then
                    Return nodeModel
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Case-insensitive recursive lookup. Folders sit in both collections, so a folder matching
        ''' the path is found by the list loop first.
        ''' </summary>
        Function GetEclipseNodeViewModelFromMetaDataFilePath(path As String) As EclipseNodeViewModel
            For Each node As EclipseNodeViewModel In MyListViewChildren
                If node.MetaDataFilePath.ToLower = path.ToLower Then Return node
            Next
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                If node.MetaDataFilePath.ToLower = path.ToLower Then Return node
                ' Assumes every tree child is an EclipseNodeTreeViewModel; another type would
                ' throw InvalidCastException.
                Dim x = DirectCast(node, EclipseNodeTreeViewModel).GetEclipseNodeViewModelFromMetaDataFilePath(path)
                If x IsNot Nothing Then Return x
            Next
            Return Nothing
        End Function
        Function GetEclipseNodeViewModel(ID As Integer) As EclipseNodeViewModel
            ' For an Integer, Nothing is 0, so ID 0 finds nothing.
            If ID = Nothing Then Return Nothing
            For Each node As EclipseNodeViewModel In MyListViewChildren
                If node.EclipseNodeID = ID Then Return node
            Next
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                If node.EclipseNodeID = ID Then Return node
                Dim x = DirectCast(node, EclipseNodeTreeViewModel).GetEclipseNodeViewModel(ID)
                If x IsNot Nothing Then Return x
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Each level inserts itself at index 0 and then recurses to its parent. For Root&gt;A&gt;B
        ''' the collection grows from [B] to [A, B] to [Root, A, B].
        ''' </summary>
        Private Overloads Sub AddToBreadCrumbPath(ByRef oc As ObservableCollection(Of EclipseNodeTreeViewModel))
            oc.Insert(0, Me)
            If MyParent IsNot Nothing Then MyParent.AddToBreadCrumbPath(oc)
        End Sub

        ''' <summary>
        ''' Expands first so the children are loaded. It then recurses into folders and sets the
        ''' mark on every list child, folders included.
        ''' </summary>
        Friend Overrides Sub MarkChildren(value As Boolean)
            IsExpanded = True
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                node.MarkChildren(value)
            Next
            For Each node As EclipseNodeViewModel In MyListViewChildren
                node.IsMarked = value
            Next
        End Sub

        ''' <summary>
        ''' Looks only at direct list children, not deeper levels.
        ''' </summary>
        Friend Overrides ReadOnly Property HasMarkedChild As Boolean
            Get
                For Each node As EclipseNodeViewModel In MyListViewChildren
                    If node.IsMarked Then Return True
                Next
                Return False
            End Get
        End Property




        ''' <summary>
        ''' Walks up the parent chain until it reaches the node, or stops with False at a database
        ''' node.
        ''' </summary>
        Public Function IsPassedNodeAncestor(node As EclipseNodeTreeViewModel) As Boolean
            If node Is Me Then Return True
            If Me.Stereotype = ST_EclipseDB Then Return False
            Return Parent.IsPassedNodeAncestor(node)
        End Function
        ''' <summary>
        ''' The sort key goes to the node type of the first selected list item. If none is selected,
        ''' it goes to the trial node type when a trial is listed, else to the first child's type.
        ''' The loop leaves at the first selected item. Reloading with False only re-sorts the
        ''' model.
        ''' </summary>
        Public Sub SortChildrenByColumn(col As EclipseColumnViewModel)
            Dim bTrialListed = False
            For Each node In MyListViewChildren
                If node.NodeType Is NodeAndFileTypes.TrialNodeType Then bTrialListed = True
                If node.IsSelectedInList Then
                    node.NodeType.SortBy = col.MetaDataKey
                    ReloadChildren(False)
                    Exit Sub
                End If
            Next
            If bTrialListed Then
                NodeAndFileTypes.TrialNodeType.SortBy = col.MetaDataKey
                ReloadChildren(False)
            ElseIf MyListViewChildren.Count > 0 Then
                MyListViewChildren(0).NodeType.SortBy = col.MetaDataKey
                ReloadChildren(False)
            End If

        End Sub
        Public ReadOnly Property EclipseNodeParentStereoType As String
            Get
                ' The stereotype of the first child's parent; ST_Unknown when the model has no
                ' children.
                If MyEclipseNode.Children.Count > 0 Then Return MyEclipseNode.Children(0).Parent.Stereotype
                Return ST_Unknown
            End Get
        End Property


        Default Public ReadOnly Property SearchResultsNode(ByVal sqvm As SearchQueryViewModel) As EclipseNodeSearchContainerViewModel
            Get
                ' A search container hands the request to its parent, so result containers are
                ' never nested.
                If TypeOf MyEclipseNode Is EclipseNodeSearchResultContainer Then Return MyParent.SearchResultsNode(sqvm)
                Dim result As EclipseNodeSearchContainerViewModel = Nothing
                For Each item As EclipseNodeViewModel In MyTreeViewChildren
                    If item.IsSearchContainer AndAlso item.Name = sqvm.Name Then
                        result = item
                        Exit For
                    End If
                Next
                If result Is Nothing Then
                    ' Unmatched query names get a new container, registered in
                    ' CurrentSearchResultNodes and placed at the top of the tree.
                    result = New EclipseNodeSearchContainerViewModel(Me, New EclipseNodeSearchResultContainer(MyEclipseNode, sqvm.Name), sqvm)
                    CurrentSearchResultNodes.Add(result)
                    MyTreeViewChildren.Insert(0, result)
                End If
                Return result
            End Get
        End Property

        Public Property CurrentColumn As EclipseColumnViewModel
            Get
                Return MyBase.MyCurrentlySelectedColumn
            End Get
            Set(value As EclipseColumnViewModel)
                MyBase.MyCurrentlySelectedColumn = value
                RaisePropertyChanged("CurrentColumn")
            End Set
        End Property
        Public ReadOnly Property BreadCrumbPath As ObservableCollection(Of EclipseNodeTreeViewModel)
            Get
                ' A fresh collection is built on every read, root first.
                Dim oc As New ObservableCollection(Of EclipseNodeTreeViewModel)

                AddToBreadCrumbPath(oc)

                Return oc
            End Get
        End Property


        Public ReadOnly Property ListViewSelection As List(Of EclipseNodeViewModel)
            Get
                ' Built on every read from the unfiltered list, so children hidden by Filter are
                ' included.
                Dim sel As New List(Of EclipseNodeViewModel)
                For Each node As EclipseNodeViewModel In MyListViewChildren
                    If node.IsSelectedInList Then sel.Add(node)
                Next
                Return sel
            End Get
        End Property

        Public ReadOnly Property OpenExplorerCommand As OpenExplorerCommand
            Get
                Return New OpenExplorerCommand
            End Get

        End Property
        Public ReadOnly Property PathButtonShortcutMenu As List(Of Object)
            Get
                ' First entry opens Explorer at this node's path, then a separator, then one entry
                ' per tree child that selects that child.
                Dim l As New List(Of Object)
                Dim mi As New MenuItem
                mi.Header = "Open Explorer"
                mi.Command = New OpenExplorerCommand()
                mi.CommandParameter = MyEclipseNode.NodePath
                l.Add(mi)
                l.Add(New Separator())
                For Each node As EclipseNodeViewModel In TreeViewChildren
                    mi = New MenuItem
                    mi.Header = New TextBlock With {.Text = node.Name}
                    mi.Icon = node.IconImage
                    mi.Command = node.SelectThisNode
                    mi.CommandParameter = node
                    l.Add(mi)
                Next
                Return l
            End Get
        End Property

        Public ReadOnly Property TreeViewChildren As ObservableCollection(Of EclipseNodeViewModel)
            Get
                Return MyTreeViewChildren
            End Get
        End Property
        Public ReadOnly Property ListViewChildren As ObservableCollection(Of EclipseNodeViewModel)
            Get
                ' A filtered read returns a new collection of case-insensitive name matches. It
                ' does not follow later changes; the ListViewChildren notification raised by
                ' ReloadChildren makes bindings read again.
                If String.IsNullOrEmpty(Filter) Then
                    Return MyListViewChildren
                Else
                    Dim l As New ObservableCollection(Of EclipseNodeViewModel)
                    For Each node As EclipseNodeViewModel In MyListViewChildren
                        If node.Name.ToLower.Contains(Filter.ToLower) Then l.Add(node)
                    Next
                    Return l
                End If
            End Get
        End Property

        Public Sub CreateNewChild(nodeType As EclipseNodeType)
            ' The ID is kept so that the reload below can find the new child, scroll to it and
            ' start its rename.
            MyCreatedNodeID = MyEclipseNode.CreateChild(nodeType, "")
            ReloadChildrenWithFileWatcher(True)
        End Sub

        Protected Overridable ReadOnly Property HasChildren As Boolean
            Get
                Return MyEclipseNode.HasChildren
            End Get
        End Property
        Public ReadOnly Property HasDummyChild As Boolean
            Get
                ' True only while the placeholder is the sole child, that is, before the first
                ' load.
                Return MyTreeViewChildren.Count = 1 AndAlso MyTreeViewChildren(0) Is DummyChild
            End Get
        End Property

        Public Sub SelectMe()
            ' Calls the base setter directly, skipping the redirection, history and expansion
            ' steps of the override below.
            MyBase.IsSelected = True
        End Sub
        Public Overrides Property IsSelected As Boolean
            Get
                Return MyIsSelected
            End Get
            Set(value As Boolean)
                ' The unchanged-value exit also ends recursion, since deselecting the previous
                ' node calls this setter on that node.
                If value = MyIsSelected Then Exit Property
                ' Nodes whose type cannot expand pass the selection to their parent.
                If Not MyEclipseNode.NodeType.CanExpand AndAlso value Then
                    CurrentBrowser.SelectNodeInTree(MyParent)
                    Exit Property
                End If
                CurrentBrowser.ShowMarkedNodesList = False
                If value Then
                    If CurrentlySelectedTreeNode IsNot Nothing Then CurrentlySelectedTreeNode.IsSelected = False
                    CurrentlySelectedTreeNode = Me
                End If

                ' Unknown nodes refresh their model. Database nodes register their metadata path
                ' unless a registered database has the same path ignoring case.
                If Stereotype = ST_Unknown Then
                    MyEclipseNode.Update()
                ElseIf Stereotype = ST_EclipseDB Then
                    Dim registered As Boolean = False
                    For Each db As EclipseDBViewModel In SharedPreferencesViewModel.RegisteredEclipseDatabases
                        If db.FullPath.ToLower = Me.MetaDataFilePath.ToLower Then
                            registered = True
                            Exit For
                        End If
                    Next
                    If Not registered Then SharedPreferencesViewModel.AddDB(Me.MetaDataFilePath)

                End If


                If value Then RaisePropertyChanged("MainMenu")

                If value Then
                    ' Appends only when this node is not already last. A new entry starts a new
                    ' branch, so forward history is cleared, as in a web browser.
                    If LastSelectedTreeViewNodes.Count = 0 OrElse Not LastSelectedTreeViewNodes.Last Is Me Then
                        LastSelectedTreeViewNodes.Add(Me)
                        NextSelectedTreeViewNodes.Clear()
                    End If

                End If
                ' MyIsSelected is read right after this, so the base setter has to run first.
                MyBase.IsSelected = value
                If MyIsSelected Then
                    IsExpanded = True
                Else
                    ' Leaving a node clears its list selection, also of children a filter hides.
                    For Each node As EclipseNodeViewModel In MyListViewChildren
                        node.IsSelectedInList = False
                    Next

                End If
                If MyIsSelected Then
                    SharedPreferencesViewModel.CurrentFolder = NodePath
                    CurrentBrowser.RaiseNewActiveNodeEvent(Me)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Expanding also expands the parent, which expands its own parent, so the whole ancestor
        ''' chain opens.
        ''' </summary>
        Public Overrides Property IsExpanded As Boolean
            Get
                Return MyIsExpanded
            End Get
            Set(value As Boolean)
                ' An expanded node whose children were never loaded goes on to load them.
                If MyIsExpanded = value AndAlso (MyIsExpandedOnce OrElse Not value) Then Exit Property
                MyIsExpanded = value
                If value AndAlso Parent IsNot Nothing AndAlso Not Parent.IsExpanded Then Parent.IsExpanded = True
                ' Children are loaded only on the first expansion. A later collapse and expand
                ' keeps the loaded children, because file-system events keep them current. A load
                ' skipped for search results clears the flag, so it is made on the next expansion
                ' or selection.
                If Not MyIsExpandedOnce Then
                    If value Then
                        MyIsExpandedOnce = True
                        ReloadChildrenWithFileWatcher(True)
                    End If
                End If

                RaisePropertyChanged("IsExpanded")

            End Set
        End Property

        ''' <summary>
        ''' Goes through the filtered ListViewChildren, so children hidden by Filter are not
        ''' updated.
        ''' </summary>
        Private Sub UpdateChildNode(filename As String)
            Dim node As EclipseNodeViewModel
            For Each node In ListViewChildren
                If node.IsFileAssociatedWithMe(filename) Then node.UpdateNode()
            Next
        End Sub
        ''' <summary>
        ''' After an in-place rename, a debounced re-sort without a model reload puts the renamed
        ''' child in order.
        ''' </summary>
        Private Sub RenameNode(node As EclipseNodeViewModel, newName As String)
            node.SetName(newName)
            StartFileWatcher(False)
        End Sub

        ''' <summary>
        ''' Runs on a watcher thread. A change updates the matching list child on the UI thread, and
        ''' a folder rename is applied in place. Other renames, creations and deletions fall through
        ''' to the debounced reload.
        ''' </summary>
        Public Sub FileWatcherCallback(source As Object, e As FileSystemEventArgs)
            Try

                _fpreset()
                Select Case e.ChangeType
                    Case IO.WatcherChangeTypes.Changed
                        CurrentBrowser.Dispatcher.BeginInvoke(Sub() UpdateChildNode(e.Name))
                        Exit Sub

                    Case IO.WatcherChangeTypes.Renamed
                        Dim rn As RenamedEventArgs = e
                        ' The children are copied on the UI thread, which changes them.
                        For Each node As EclipseNodeViewModel In CurrentBrowser.Dispatcher.Invoke(Function() ListViewChildren.ToList())
                            ' Only folder renames are matched here; a file rename goes on to the
                            ' full reload.
                            If node.IsFolder AndAlso node.NodePath = rn.OldFullPath Then
                                CurrentBrowser.Dispatcher.BeginInvoke(Sub() RenameNode(node, rn.Name))
                                Exit Sub
                            End If
                        Next

                End Select
                StartFileWatcher(True)
            Catch e2 As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Three events 30 ms apart restart the timer each time, so one reload runs 100 ms after
        ''' the last event. The argument picks the handler only when the timer is created.
        ''' </summary>
        Public Sub StartFileWatcher(bReloadArgument As Boolean)
            ' Watcher threads and the timer's thread share the timer field, so they take turns.
            SyncLock Me
                If MyFileWatcherTimer Is Nothing Then
                    MyFileWatcherTimer = New Timer(100)
                    If bReloadArgument Then
                        AddHandler MyFileWatcherTimer.Elapsed, AddressOf FileWatcherTimerElapsedReloadTrue
                    Else
                        AddHandler MyFileWatcherTimer.Elapsed, AddressOf FileWatcherTimerElapsedReloadFalse
                    End If

                    MyFileWatcher.EnableRaisingEvents = True
                Else
                    MyFileWatcherTimer.Stop()
                End If
                MyFileWatcherTimer.Start()
            End SyncLock
        End Sub
        ''' <summary>
        ''' The timer is disposed and cleared under the lock so the next event creates a new one.
        ''' The model is then reloaded on the UI thread.
        ''' </summary>
        Private Sub FileWatcherTimerElapsedReloadTrue(source As Object, e As ElapsedEventArgs)
            SyncLock Me
                If MyFileWatcherTimer IsNot Nothing Then
                    Try
                        MyFileWatcherTimer.Dispose()
                        MyFileWatcherTimer = Nothing
                    Catch e2 As Exception

                    End Try
                End If
            End SyncLock
            CurrentBrowser.Dispatcher.BeginInvoke(Sub()
                                                      ReloadChildrenWithFileWatcher(True)
                                                  End Sub)
        End Sub
        ''' <summary>
        ''' Same as above, but the reload only re-sorts the model.
        ''' </summary>
        Private Sub FileWatcherTimerElapsedReloadFalse(source As Object, e As ElapsedEventArgs)
            SyncLock Me
                If MyFileWatcherTimer IsNot Nothing Then
                    MyFileWatcherTimer.Dispose()
                    MyFileWatcherTimer = Nothing
                End If
            End SyncLock
            CurrentBrowser.Dispatcher.BeginInvoke(Sub()

                                                      ReloadChildrenWithFileWatcher(False)
                                                  End Sub)
        End Sub
        Public Sub InvokeReloadChildren(bReloadModel As Boolean)
            ' Lets callers on other threads request a reload, which runs on the UI thread.
            CurrentBrowser.Dispatcher.BeginInvoke(Sub() Me.ReloadChildrenWithFileWatcher(bReloadModel))
        End Sub

        ''' <summary>
        ''' Stops the folder children first, then disposes this watcher and clears the field so
        ''' RestartFileWatcher builds a new one.
        ''' </summary>
        Public Overrides Sub StopFileWatchers()
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                node.StopFileWatchers()
            Next
            If MyFileWatcher Is Nothing Then Exit Sub
            MyFileWatcher.Dispose()
            MyFileWatcher = Nothing
        End Sub
        ''' <summary>
        ''' Recurses over tree children, since only folder nodes hold watchers.
        ''' </summary>
        Public Overrides Sub RestartFileWatchers()
            For Each node As EclipseNodeViewModel In MyTreeViewChildren
                node.RestartFileWatchers()
            Next
            RestartFileWatcher()
        End Sub
        ''' <summary>
        ''' Runs one second after each start. If the folder exists again the watcher is restarted.
        ''' Otherwise it retries: counts 0 through 5 each restart the timer, so the seventh check
        ''' (about seven seconds) gives up. A dialog and tree rebuild follow only if the drive root
        ''' is gone too.
        ''' </summary>
        Private Sub ErrorTimerElapsed()
            If Not Directory.Exists(MyFileWatcher.Path) Then
                If MyErrorWatcherTimerElapsedCount > 5 Then
                    If Not Directory.Exists(System.IO.Path.GetPathRoot(MyFileWatcher.Path)) AndAlso MyShowDriveDisconnectedDialog Then
                        MyShowDriveDisconnectedDialog = False
                        MessageBox.Show("The drive """ & System.IO.Path.GetPathRoot(MyFileWatcher.Path) & """ is no longer available.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        ' This runs on a timer thread, so the tree is rebuilt on the UI thread.
                        CurrentBrowser.Dispatcher.Invoke(Sub() CurrentBrowser.InitTreeView())
                        ' Cleared for the dialog and set back afterward, so a later disconnect can
                        ' report again.
                        MyShowDriveDisconnectedDialog = True
                    End If


                Else
                    MyErrorWatcherTimer.Start()
                    MyErrorWatcherTimerElapsedCount += 1
                End If
            Else
                RestartFileWatcher()
            End If
        End Sub
        ''' <summary>
        ''' Creates the one-shot one-second timer, or restarts it, and resets the retry count. Each
        ''' new error therefore begins a fresh window of seven checks.
        ''' </summary>
        Private Sub FileSystemWatcherErrorHandler(ByVal source As Object, ByVal e As ErrorEventArgs)
            If MyErrorWatcherTimer Is Nothing Then
                MyErrorWatcherTimer = New Timer(1000)
                MyErrorWatcherTimer.AutoReset = False

                AddHandler MyErrorWatcherTimer.Elapsed, AddressOf ErrorTimerElapsed
                MyErrorWatcherTimer.Enabled = True
            Else
                MyErrorWatcherTimer.Stop()
            End If
            MyErrorWatcherTimerElapsedCount = 0
            MyErrorWatcherTimer.Start()

        End Sub
        ''' <summary>
        ''' Creates the watcher once, with its handlers, non-recursive, for name and last-write
        ''' changes. On every call it points the watcher at the node path and switches events off
        ''' and on. Any exception, such as a missing folder, leaves the watcher as it was.
        ''' </summary>
        Private Sub RestartFileWatcher()
            Try
                If MyEclipseNode Is Nothing Then Exit Sub
                If MyFileWatcher Is Nothing Then
                    If MyEclipseNode.DriveType <> DriveType.Fixed Then
                        MyFileWatcher = New FileSystemWatcher
                    Else
                        MyFileWatcher = New FileSystemWatcher
                    End If
                    MyFileWatcher.IncludeSubdirectories = False
                    MyFileWatcher.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite
                    MyFileWatcher.Filter = "*"

                    AddHandler MyFileWatcher.Created, AddressOf FileWatcherCallback
                    AddHandler MyFileWatcher.Deleted, AddressOf FileWatcherCallback
                    AddHandler MyFileWatcher.Renamed, AddressOf FileWatcherCallback
                    AddHandler MyFileWatcher.Changed, AddressOf FileWatcherCallback
                    AddHandler MyFileWatcher.Error, AddressOf FileSystemWatcherErrorHandler

                End If
                MyFileWatcher.Path = MyEclipseNode.NodePath
                MyFileWatcher.EnableRaisingEvents = False
                MyFileWatcher.EnableRaisingEvents = True
            Catch e2 As Exception

            End Try
        End Sub
        Public Sub ReloadChildrenWithFileWatcher(bReloadModel As Boolean)
            Try
                ' While the selected tree node holds search results no load happens, and the
                ' cleared flag makes the next expansion try again.
                If CurrentlySelectedTreeNode IsNot Nothing AndAlso CurrentlySelectedTreeNode.ContainsSearchResults Then
                    MyIsExpandedOnce = False
                    Exit Sub
                End If

                ReloadChildren(bReloadModel)
                ' Runs after the reload, so newly added folder children get watchers too.
                RestartFileWatchers()
            Catch e As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Merges the model's children into the existing view models. For example, with the old
        ''' list [a, b, c] and model [b, d], b moves to 0 giving [b, a, c], then d is inserted at 1
        ''' giving [b, d, a, c], and the trailing a and c are removed, leaving [b, d].
        ''' </summary>
        Public Overridable Sub ReloadChildren(bReloadModel As Boolean)
            Try
                If bReloadModel Then MyEclipseNode.Expand() Else MyEclipseNode.RedoSort()
                Dim node As EclipseNodeViewModel
                Dim fst As Boolean = False
                Dim fstItem As EclipseNodeViewModel = Nothing
                If MyTreeViewChildren.Count = 1 AndAlso MyTreeViewChildren(0) Is DummyChild Then MyTreeViewChildren.Remove(DummyChild)
                ' The snapshot keeps the search for existing view models independent of the Insert
                ' and Move calls below.
                Dim listChildrenSnapshot(MyListViewChildren.Count - 1) As EclipseNodeViewModel
                MyListViewChildren.CopyTo(listChildrenSnapshot, 0)

                Dim iTree As Integer = 0
                Dim iList As Integer = 0
                For Each nodeDB As EclipseNodeBaseClass In MyEclipseNode.Children
                    Try
                        node = Array.Find(listChildrenSnapshot, Function(item As EclipseNodeViewModel) item.IsMyEclipseNode(nodeDB))
                        If node Is Nothing Then
                            If Not nodeDB.IsFolder Then

                                ' Files get list-only view models; folders get tree view models
                                ' and also appear in the tree collection.
                                node = New EclipseNodeListViewModel(Me, nodeDB)
                            Else
                                node = New EclipseNodeTreeViewModel(Me, nodeDB)
                            End If
                            If nodeDB.IsFolder Then MyTreeViewChildren.Insert(iTree, node)
                            MyListViewChildren.Insert(iList, node)
                            ' fst stays true only if exactly one new child appears in this pass; a
                            ' second new child clears it.
                            If fstItem Is Nothing Then
                                fstItem = node
                                fst = True
                            Else
                                fst = False
                            End If
                        Else
                            Dim currentIndex As Integer
                            If nodeDB.IsFolder Then
                                currentIndex = MyTreeViewChildren.IndexOf(node)
                                If iTree <> currentIndex Then MyTreeViewChildren.Move(currentIndex, iTree)
                            End If
                            currentIndex = MyListViewChildren.IndexOf(node)
                            If currentIndex <> iList Then MyListViewChildren.Move(currentIndex, iList)
                        End If
                        ' A new child's view model may only appear in a later reload;
                        ' MyCreatedNodeID stays set until a child with that ID is seen.
                        If node.EclipseNodeID = MyCreatedNodeID Then
                            CurrentBrowser.ScrollIntoView(node)
                            NodeToBeRenamed = node
                            MyCreatedNodeID = Nothing
                        End If
                        If MyRenamingNodeID = node.EclipseNodeID Then
                            CurrentBrowser.ScrollIntoView(node)
                            MyRenamingNodeID = Nothing
                        End If
                    Catch ex As Exception

                    Finally
                        ' Counted in Finally, so a child that throws still keeps later positions
                        ' aligned with the model's order.
                        If nodeDB.IsFolder Then iTree += 1
                        iList += 1
                    End Try

                Next
                While iList < MyListViewChildren.Count
                    ' Unmarked before removal, so a vanished child does not stay marked.
                    MyListViewChildren(iList).IsMarked = False
                    MyListViewChildren.RemoveAt(iList)
                End While

                While iTree < MyTreeViewChildren.Count
                    ' A removed folder's watchers are stopped with it.
                    MyTreeViewChildren(iTree).StopFileWatchers()
                    MyTreeViewChildren.RemoveAt(iTree)
                End While
                For Each node In MyTreeViewChildren
                    ' Folders not yet checked for sub-nodes are queued with the browser.
                    If Not node.HasCheckedForSubNodes Then CurrentBrowser.TreeNodesNeedingCheckForSubNodes.Add(node)
                Next
                For Each node In MyListViewChildren
                    node.UpdateNode()
                Next
                UpdateNode()
                RaisePropertyChanged("TreeViewChildren")
                RaisePropertyChanged("ListViewChildren")
                ' Scrolls to the newly added child only when it is the single new one.
                If fst Then
                    CurrentBrowser.ScrollIntoView(fstItem)
                End If
            Catch e As Exception

            End Try
        End Sub


        Friend Overrides Sub ClearChildren()
            MyListViewChildren.Clear()


            MyTreeViewChildren.Clear()
        End Sub
        Friend Overrides Sub ClearDummy()
            ' Clears only when the placeholder is the sole child, leaving loaded children alone.
            If MyTreeViewChildren.Count = 1 AndAlso MyTreeViewChildren.First Is DummyChild Then MyTreeViewChildren.Clear()
        End Sub
        Friend Overrides Sub RemoveChild(child As EclipseNodeViewModel)
            MyTreeViewChildren.Remove(child)
            MyListViewChildren.Remove(child)
        End Sub

        ''' <summary>
        ''' The base reports 0 and ignores assignments; derived types can override it.
        ''' </summary>
        Public Overridable Property SearchedNodesCount As Integer
            Get
                Return Nothing
            End Get
            Set(value As Integer)

            End Set
        End Property
        ''' <summary>
        ''' The base reports 0; derived types can override it.
        ''' </summary>
        Public Overridable ReadOnly Property FoundNodesCount As Integer
            Get
                Return Nothing
            End Get
        End Property




    End Class
End Namespace
