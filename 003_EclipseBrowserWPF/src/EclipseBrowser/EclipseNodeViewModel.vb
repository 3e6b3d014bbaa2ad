' Wraps one browser node (MyEclipseNode, held by the base class) as a WPF view model, exposing its
' name, metadata, marks, menus, quality indicators and file images for binding. Marks live in one
' shared collection that is created and loaded from file on first use. Only trial nodes hold their
' own mark; other markable nodes pass a mark to their children and report one through
' HasMarkedChild. Ancestors are re-notified after each change. Metadata is edited in two steps:
' set CurrentlyEditingMetaDataKey first, then read or write CurrentlyEditingMetaDataValue, whose
' setter renames the node or stores the value. Many overridable members are empty here and are
' replaced by tree-capable subclasses.
Imports System.Windows
Imports System.Windows.Media
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Controls

Namespace EclipseBrowser
    <DebuggerDisplay("Name = {Name}")>
    Friend Class EclipseNodeViewModel
        Inherits EclipseNodeViewModelBaseClass

        Protected Shared Property MyCurrentlySelectedColumn As EclipseColumnViewModel
        ''' <summary>
        ''' Set once in the constructor and may be Nothing for a root node. Used to expand the
        ''' parent in Open, to reload siblings after a rename and to get the list selection for
        ''' ContextMenuItems.
        ''' </summary>
        Protected ReadOnly MyParent As EclipseNodeTreeViewModel

        ''' <summary>
        ''' Set only on trial nodes. Other markable nodes leave it False and report their mark
        ''' through HasMarkedChild instead.
        ''' </summary>
        Private MyIsMarked As Boolean = False
        ''' <summary>
        ''' Shared by all nodes. It stays Nothing until CurrentMarkedNodes first creates and loads
        ''' it.
        ''' </summary>
        Private Shared MyMarkedNodes As MarkedNodeObservableCollection = Nothing
        ''' <summary>
        ''' Shared across all nodes and keyed by metadata key. It holds the last value written
        ''' through CurrentlyEditingMetaDataValue, which the getter uses to suggest the next value.
        ''' </summary>
        Private Shared LastUsedMetaDataValues As New Dictionary(Of String, String)
        ''' <summary>
        ''' Shared and rebuilt in place by GenerateMenu on every read of MainMenu, so bindings
        ''' always see the same collection instance.
        ''' </summary>
        Private Shared MyMainMenu As New ObservableCollection(Of Object)
        ''' <summary>
        ''' Holds one FileImage per entry of NodeAndFileTypes.EclipseFileImages, built in the
        ''' constructor and refreshed on each read of Images.
        ''' </summary>
        Private MyFileImages As New ObservableCollection(Of FileImage)
        Private MyFilter As String = ""
        Private MyIsSelectedInList As Boolean = False
        Private MyCurrentlyEditingMetaDataKey As String = ""
        ''' <summary>
        ''' Records the ID of the node most recently renamed through CurrentlyEditingMetaDataValue.
        ''' Being shared, it keeps only one ID for the whole browser.
        ''' </summary>
        Protected Shared MyRenamingNodeID As Integer = 0

        ''' <summary>
        ''' Creates the shared mark collection lazily and loads it from file exactly once. Every
        ''' later call on any node returns that same instance.
        ''' </summary>
        Public Shared ReadOnly Property CurrentMarkedNodes As MarkedNodeObservableCollection
            Get
                If MyMarkedNodes Is Nothing Then
                    MyMarkedNodes = New MarkedNodeObservableCollection()
                    MyMarkedNodes.InitializeFromFile()
                End If
                Return MyMarkedNodes
            End Get
        End Property

        Public Shared ReadOnly Property CurrentMarkedNodesCollection As ObservableCollection(Of EclipseNodeViewModel)
            Get
                Return CurrentMarkedNodes.MarkedNodes
            End Get
        End Property

        ''' <summary>
        ''' Clears MyMainMenu and refills it with the fixed dialog items, a checkable
        ''' tree-visibility item and one item per registered database. The current database is
        ''' prefixed with "Active: " and shown extra bold.
        ''' </summary>
        Public Shared Sub GenerateMenu()
            MyMainMenu.Clear()
            MyMainMenu.Add(New MenuItem With {.Header = "About proEclipse...", .Command = New ShowAboutBox()})
            MyMainMenu.Add(New MenuItem With {.Header = "Manage Eclipse Databases...", .Command = New ShowManageDatabasesDialog()})
            MyMainMenu.Add(New MenuItem With {.Header = "Configure Column Types...", .Command = New ShowColumnTypeEditDialog()})
            MyMainMenu.Add(New Separator())
            Dim item As New MenuItem With {.Header = "Show Data Tree", .IsChecked = Globals.CurrentBrowser.TreeViewVisible, .Command = New ChangeDataTreeVisibility()}
            ' Makes the item its own command parameter, so the command receives the menu item
            ' whose IsChecked it reflects.
            item.CommandParameter = item
            MyMainMenu.Add(item)
            MyMainMenu.Add(New Separator())
            ' Copies the registered databases into a separate list, so sorting does not reorder
            ' the preferences collection.
            Dim databases As New List(Of EclipseDBViewModel)
            Dim registeredDb As EclipseDBViewModel
            For Each registeredDb In Globals.SharedPreferencesViewModel.RegisteredEclipseDatabases
                databases.Add(registeredDb)
            Next
            ' Uses the default comparer, so EclipseDBViewModel must be comparable or List.Sort
            ' throws InvalidOperationException.
            databases.Sort()
            For Each db As EclipseDBViewModel In databases
                item = New MenuItem()
                ' Reference comparison: only the very instance held as CurrentDB gets the bold
                ' "Active" label.
                If db Is Globals.SharedPreferencesViewModel.CurrentDB Then
                    item.Header = New TextBlock With {.Text = "Active: " & db.NameAndPath}
                    item.FontWeight = FontWeights.ExtraBold
                Else
                    item.Header = New TextBlock With {.Text = db.NameAndPath}
                End If
                item.Icon = db.IconImage
                item.Command = db.SelectThisDB
                item.CommandParameter = db
                MyMainMenu.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds the menu on every read, so the database list and the tree-visibility check mark
        ''' are current whenever the menu is bound.
        ''' </summary>
        Public Shared ReadOnly Property MainMenu As ObservableCollection(Of Object)
            Get
                GenerateMenu()
                Return MyMainMenu
            End Get
        End Property

        ''' <summary>
        ''' Builds a new list on each read of the node types the user may create under this node. A
        ''' type qualifies when UserCanCreate is set and one of its HierarchicalParents has the same
        ''' Stereotype as this node. For example, a type whose parents include a session-stereotype
        ''' type appears only on session-stereotype nodes.
        ''' </summary>
        Public ReadOnly Property UserCreationNodes As ObservableCollection(Of EclipseNodeTemplateViewModel)
            Get
                Dim templates As New ObservableCollection(Of EclipseNodeTemplateViewModel)
                For Each candidateType As EclipseNodeType In NodeAndFileTypes.EclipseNodeTypes
                    If candidateType.UserCanCreate AndAlso candidateType.HierarchicalParents.Find(Function(item As EclipseNodeType) item.Stereotype = MyEclipseNode.Stereotype) IsNot Nothing Then
                        templates.Add(New EclipseNodeTemplateViewModel(candidateType))
                    End If
                Next
                Return templates
            End Get
        End Property

        ''' <summary>
        ''' Returns False in the base class and ignores writes. Subclasses that show search paths
        ''' override both accessors.
        ''' </summary>
        Public Overridable Property DisplaySearchPath As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Returns a new command instance on every read, so command objects keep no state between
        ''' uses.
        ''' </summary>
        Public Overridable ReadOnly Property ExportASCIICommand As ICommand
            Get
                Return New ExportASCIICommand()
            End Get
        End Property

        Public Overridable ReadOnly Property ExportExcelCommand As ICommand
            Get
                Return New ExportExcelCommand()
            End Get
        End Property

        Public Overridable ReadOnly Property ContainsSearchResults As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Raises ListViewChildren rather than Filter, so anything bound to the child list is read
        ''' again with the new filter text.
        ''' </summary>
        Public Property Filter As String
            Get
                Return MyFilter
            End Get
            Set(value As String)
                MyFilter = value
                RaisePropertyChanged("ListViewChildren")
            End Set
        End Property

        Public ReadOnly Property IsArchived As Boolean
            Get
                Return MyEclipseNode.NodeType.Stereotype = ST_Archived
            End Get
        End Property

        ''' <summary>
        ''' True only for five stereotypes: ST_Trial, ST_Session, ST_Patient,
        ''' ST_PatientClassification and ST_EclipseDB. The IsMarked setter ignores every other node.
        ''' </summary>
        Public ReadOnly Property CanMark As Boolean
            Get
                If MyEclipseNode.Stereotype <> ST_Trial AndAlso MyEclipseNode.Stereotype <> ST_Session AndAlso MyEclipseNode.Stereotype <> ST_Patient AndAlso MyEclipseNode.Stereotype <> ST_PatientClassification AndAlso MyEclipseNode.Stereotype <> ST_EclipseDB Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Public Property IsMarked As Boolean
            Get
                ' A container counts as marked as soon as any child is marked, because
                ' HasMarkedChild is part of the result.
                Return MyIsMarked OrElse HasMarkedChild
            End Get
            Set(value As Boolean)
                ' Compares against the combined getter, not MyIsMarked. Setting True on a
                ' container that already has one marked child is therefore a no-op, while setting
                ' False clears all its children.
                If CanMark AndAlso IsMarked <> value Then
                    ' Non-trial nodes store no flag of their own. They push the value down through
                    ' MarkChildren and only raise the notification.
                    If MyEclipseNode.Stereotype <> ST_Trial Then
                        MarkChildren(value)
                        RaisePropertyChanged("IsMarked")
                        Return
                    End If
                    MyIsMarked = value
                    ' The IndexOf checks keep the shared collection free of duplicates and make
                    ' removal happen only when the node is present.
                    If value AndAlso CurrentMarkedNodes.IndexOf(Me) < 0 Then
                        CurrentMarkedNodes.Add(Me)
                    End If
                    If Not value AndAlso CurrentMarkedNodes.IndexOf(Me) >= 0 Then
                        CurrentMarkedNodes.Remove(Me)
                    End If
                    RaisePropertyChanged("IsMarked")
                    ' Runs after the change so each ancestor re-reads IsMarked and its
                    ' HasMarkedChild state.
                    UpdateAllParentMarks()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Walks up the Parent chain recursively until a node with no parent, raising IsMarked at
        ''' each level.
        ''' </summary>
        Private Sub UpdateAllParentMarks()
            If Parent IsNot Nothing Then
                Parent.RaisePropertyChanged("IsMarked")
                Parent.UpdateAllParentMarks()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing in the base class; nodes with children override it to mark or unmark them.
        ''' </summary>
        Friend Overridable Sub MarkChildren(value As Boolean)
        End Sub

        Friend Overridable ReadOnly Property HasMarkedChild As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True for non-folder nodes. Subclasses may override it.
        ''' </summary>
        Public Overridable ReadOnly Property ListViewOnly As Boolean
            Get
                Return Not MyEclipseNode.IsFolder
            End Get
        End Property

        Public ReadOnly Property Colour As Color
            Get
                Return MyEclipseNode.Colour
            End Get
        End Property

        ''' <summary>
        ''' Reports the node ID to the browser only when the node becomes selected, and before
        ''' raising the change. Deselection raises only the property change.
        ''' </summary>
        Public Property IsSelectedInList As Boolean
            Get
                Return MyIsSelectedInList
            End Get
            Set(value As Boolean)
                If MyIsSelectedInList <> value Then
                    MyIsSelectedInList = value
                    If value AndAlso MyEclipseNode IsNot Nothing Then
                        Globals.CurrentBrowser.RaiseNewSelectedNodeEvent(MyEclipseNode.ID)
                    End If
                    RaisePropertyChanged("IsSelectedInList")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Raises IsSelected only on an actual change, so writing the same value again does not
        ''' trigger bindings.
        ''' </summary>
        Public Overrides Property IsSelected As Boolean
            Get
                Return MyIsSelected
            End Get
            Set(value As Boolean)
                If value <> MyIsSelected Then
                    MyIsSelected = value
                    RaisePropertyChanged("IsSelected")
                End If
            End Set
        End Property

        Public Overridable ReadOnly Property IsVisibleInTree As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overridable Property IsExpanded As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Raises the value as well as the key, so an editor bound to CurrentlyEditingMetaDataValue
        ''' reloads for the newly chosen key. Set the key before reading or writing the value.
        ''' </summary>
        Public Property CurrentlyEditingMetaDataKey As String
            Get
                Return MyCurrentlyEditingMetaDataKey
            End Get
            Set(value As String)
                MyCurrentlyEditingMetaDataKey = value
                RaisePropertyChanged("CurrentlyEditingMetaDataValue")
                RaisePropertyChanged("CurrentlyEditingMetaDataKey")
            End Set
        End Property

        Public Overridable Sub StopFileWatchers()
        End Sub

        Public Overridable Sub RestartFileWatchers()
        End Sub

        ''' <summary>
        ''' The name key returns Name. Any other key returns the stored value. When the stored value
        ''' is empty and a last-used value exists for the key, it suggests that value with its
        ''' trailing number raised by one and its zero padding kept. For example "Trial007" gives
        ''' "Trial008", "Run9" gives "Run10", and "Left" is offered as "Left".
        ''' </summary>
        Public Property CurrentlyEditingMetaDataValue As String
            Get
                If MyCurrentlyEditingMetaDataKey = NodeNameMetaDataKey Then
                    Return Name
                Else
                    Dim metaValue As String = MyEclipseNode.MetaDataValue("", MyCurrentlyEditingMetaDataKey)
                    If String.IsNullOrEmpty(metaValue) AndAlso LastUsedMetaDataValues.ContainsKey(MyCurrentlyEditingMetaDataKey) Then
                        metaValue = LastUsedMetaDataValues(MyCurrentlyEditingMetaDataKey)
                        Dim numberPart As String = ""
                        Dim digitCount As Integer = 0
                        ' Strips trailing digits one at a time, prepending each to numberPart.
                        ' digitCount keeps the original width for padding, so "A0099" splits into
                        ' "A" and "0099" with a width of 4.
                        While metaValue.Length > 0 AndAlso Char.IsNumber(metaValue(metaValue.Length - 1))
                            numberPart = metaValue.Substring(metaValue.Length - 1) & numberPart
                            metaValue = metaValue.Substring(0, metaValue.Length - 1)
                            digitCount += 1
                        End While
                        If Not String.IsNullOrEmpty(numberPart) Then
                            ' A digit run too long for Long, or characters that Char.IsNumber
                            ' accepts but Long.Parse rejects, throw here and fall into the Catch.
                            Try
                                Dim number As Long = Long.Parse(numberPart)
                                number += 1
                                numberPart = number.ToString()
                                ' Pads with leading zeros back to the original width. A number
                                ' that gains a digit is left wider, so "99" becomes "100" and
                                ' nothing is cut.
                                While numberPart.Length < digitCount
                                    numberPart = "0" & numberPart
                                End While
                                metaValue &= numberPart
                            Catch ex As Exception
                                ' A number that can't be raised is offered unchanged.
                                metaValue &= numberPart
                            End Try
                        End If
                        Return metaValue
                    Else
                        Return metaValue
                    End If
                End If
            End Get
            Set(value As String)
                ' Treats Nothing as an empty string, so the comparison and the stored value below
                ' always get a string.
                If value Is Nothing Then
                    value = ""
                End If
                Dim oldName As String
                Dim renameError As Exception
                Dim column As EclipseColumnViewModel
                ' Renames only when the new name differs. The node's file watchers are stopped
                ' first; this is a no-op in the base class.
                If MyCurrentlyEditingMetaDataKey = NodeNameMetaDataKey Then
                    oldName = MyEclipseNode.Name
                    If oldName <> value Then
                        StopFileWatchers()
                        ' Rename returns False on failure, and then nothing else happens. On
                        ' success the ID is recorded and the browser gets the old name. The
                        ' parent's children are reloaded only when there is no current database or
                        ' it has ForceRefresh set.
                        If MyEclipseNode.Rename(value) Then
                            MyRenamingNodeID = MyEclipseNode.ID
                            Globals.CurrentBrowser.RaiseNodeRenamed(MyEclipseNode.ID, oldName)
                            Try
                                If Globals.SharedPreferencesViewModel.CurrentDB Is Nothing OrElse Globals.SharedPreferencesViewModel.CurrentDB.ForceRefresh Then
                                    If MyParent IsNot Nothing Then
                                        MyParent.InvokeReloadChildren(True)
                                    End If
                                End If
                            Catch ex As Exception
                                ' An exception from the reload is caught and kept in renameError;
                                ' the setter then returns normally.
                                renameError = ex
                            End Try
                        End If
                    End If
                Else
                    ' For a column whose values are mutually exclusive, any sibling in the
                    ' parent's ListViewChildren holding the same value is cleared first. For
                    ' example, if sibling A holds "Best" and this node is set to "Best", A's value
                    ' becomes "". Clearing happens before this node's own write, so the loop may
                    ' also blank this node, which the next write then restores.
                    column = Globals.SharedPreferencesViewModel.GetColumnCorrespondingToMetaDataKey(MyCurrentlyEditingMetaDataKey)
                    If column IsNot Nothing AndAlso column.ValuesAreMutuallyExclusive Then
                        For Each sibling As EclipseNodeViewModel In Parent.ListViewChildren
                            Dim siblingMetaData As Dictionary(Of String, String) = sibling.MetaData
                            If siblingMetaData.ContainsKey(MyCurrentlyEditingMetaDataKey) AndAlso siblingMetaData(MyCurrentlyEditingMetaDataKey) = value Then
                                sibling.SetMetaData(MyCurrentlyEditingMetaDataKey, "")
                            End If
                        Next
                    End If
                    MyEclipseNode.MetaDataValue("", MyCurrentlyEditingMetaDataKey) = value
                    ' Remembers the value so that the getter can suggest the next value for an
                    ' empty field under this key.
                    LastUsedMetaDataValues(MyCurrentlyEditingMetaDataKey) = value
                    RaisePropertyChanged("MetaData")
                End If
            End Set
        End Property

        Public ReadOnly Property StaticData As Dictionary(Of String, Object)
            Get
                Return MyEclipseNode.GetStaticDataDictionary()
            End Get
        End Property

        Public ReadOnly Property MetaData As Dictionary(Of String, String)
            Get
                Return MyEclipseNode.GetMetaDataDictionary()
            End Get
        End Property

        Public ReadOnly Property ChildMetaDataKeys As List(Of String)
            Get
                Return MyEclipseNode.GetChildMetaDataKeys()
            End Get
        End Property

        ''' <summary>
        ''' Writes with an empty first argument, as the editing setter does, then raises MetaData so
        ''' bound views refresh. The mutually exclusive column logic uses it to clear siblings.
        ''' </summary>
        Public Sub SetMetaData(metaDataKey As String, value As String)
            MyEclipseNode.MetaDataValue("", metaDataKey) = value
            RaisePropertyChanged("MetaData")
        End Sub

        ''' <summary>
        ''' This overload makes the item its own CommandParameter; the other overload takes an
        ''' explicit parameter.
        ''' </summary>
        Private Function CreateMenuItem(header As String, command As ICommand) As MenuItem
            Dim item As New MenuItem With {.Header = New TextBlock With {.Text = header}, .Command = command}
            item.CommandParameter = item
            Return item
        End Function

        Private Function CreateMenuItem(header As String, command As ICommand, param As Object) As MenuItem
            Return New MenuItem With {.Header = New TextBlock With {.Text = header}, .Command = command, .CommandParameter = param}
        End Function

        ''' <summary>
        ''' Walks from the last index down to 0, so if clearing a mark removes that node from
        ''' MarkedNodes, the indexes still to be visited stay valid.
        ''' </summary>
        Public Sub ClearMarks()
            For i As Integer = CurrentMarkedNodes.MarkedNodes.Count - 1 To 0 Step -1
                CurrentMarkedNodes.MarkedNodes(i).IsMarked = False
            Next
        End Sub

        ''' <summary>
        ''' Offers a single Unmark item built over the marked nodes currently selected in the list.
        ''' The list of nodes may be empty.
        ''' </summary>
        Public ReadOnly Property MarkedListContextMenuItems As List(Of Object)
            Get
                Dim items As New List(Of Object)
                Dim selectedNodes As New List(Of EclipseNodeViewModel)
                For Each node As EclipseNodeViewModel In CurrentMarkedNodes.MarkedNodes
                    If node.IsSelectedInList Then
                        selectedNodes.Add(node)
                    End If
                Next
                items.Add(CreateMenuItem("Unmark", New MarkNodeCommand(selectedNodes)))
                Return items
            End Get
        End Property

        ''' <summary>
        ''' Builds one of three menus: one for a multi-node selection, one for an archived node
        ''' (Restore only), and one for a single ordinary node. A new list is built on each read.
        ''' </summary>
        Public ReadOnly Property ContextMenuItems As List(Of Object)
            Get
                Dim items As New List(Of Object)
                Dim deleteItem As MenuItem
                Dim selection As List(Of EclipseNodeViewModel) = MyParent.ListViewSelection
                If selection.Count > 1 Then
                    ' Groups the selection by type name so that each type gets its own Delete
                    ' item.
                    Dim nodesByType As New Dictionary(Of String, List(Of EclipseNodeViewModel))
                    For Each node As EclipseNodeViewModel In selection
                        If Not nodesByType.ContainsKey(node.NodeType.NodeType) Then
                            nodesByType(node.NodeType.NodeType) = New List(Of EclipseNodeViewModel)
                        End If
                        nodesByType(node.NodeType.NodeType).Add(node)
                    Next
                    Dim unmarkedCount As Integer = 0
                    Dim markedCount As Integer = 0
                    ' Counts only markable nodes. For example, a selection of two unmarked and one
                    ' marked markable node gives "Mark 2, unmark 1 nodes", and that one command
                    ' covers the whole selection.
                    For Each node As EclipseNodeViewModel In selection
                        If node.CanMark Then
                            If node.IsMarked Then
                                markedCount += 1
                            Else
                                unmarkedCount += 1
                            End If
                        End If
                    Next
                    Dim markText As String = ""
                    If unmarkedCount > 0 Then
                        markText = "Mark " & unmarkedCount.ToString()
                    End If
                    If markedCount > 0 Then
                        If markText.Length > 0 Then
                            markText = markText & ", unmark " & markedCount.ToString()
                        Else
                            markText = markText & "Unmark " & markedCount.ToString()
                        End If
                    End If
                    If Not String.IsNullOrEmpty(markText) Then
                        markText &= " nodes"
                        items.Add(CreateMenuItem(markText, New MarkNodeCommand(selection)))
                    End If
                    If CurrentMarkedNodes.MarkedNodes.Count > 0 Then
                        items.Add(CreateMenuItem("Clear All Marks", New ClearMarksCommand(Me)))
                    End If
                    ' Adds a separator only when mark items were added above the Delete items.
                    If items.Count > 0 Then
                        items.Add(New Separator())
                    End If
                    For Each typeName As String In nodesByType.Keys
                        ' Adds "s" when the group has more than one node, giving "Delete 1 <type>"
                        ' or "Delete 3 <type>s".
                        deleteItem = CreateMenuItem("Delete " & nodesByType(typeName).Count.ToString() & " " & typeName & If(nodesByType(typeName).Count > 1, "s", ""), New DeleteNodeCommand(nodesByType(typeName)))
                        items.Add(deleteItem)
                    Next
                ElseIf MyEclipseNode.NodeType.Stereotype = ST_Archived Then
                    ' Uses the first selected node with an empty backup path, so the list
                    ' selection must hold at least one node.
                    items.Add(CreateMenuItem("Restore """ & Name & """", New RestoreNodeCommand(selection(0), "")))
                Else
                    Dim typeAdded As Boolean = False
                    ' For a node of unknown type, offers "Set Type" for every type that lists the
                    ' parent's node type (by reference) among its HierarchicalParents. That type
                    ' is passed as the command parameter.
                    If MyEclipseNode.NodeType Is NodeAndFileTypes.UnknownNodeType Then
                        For Each candidateType As EclipseNodeType In NodeAndFileTypes.EclipseNodeTypes
                            If candidateType.HierarchicalParents.Find(Function(item As EclipseNodeType) item Is MyEclipseNode.Parent.NodeType) IsNot Nothing Then
                                items.Add(CreateMenuItem("Set Type: " & candidateType.NodeType, New SetNodeTypeCommand(Me), candidateType))
                                typeAdded = True
                            End If
                        Next
                    End If
                    If typeAdded Then
                        items.Add(New Separator())
                    End If
                    items.Add(CreateMenuItem("Open """ & Name & """", New OpenThisNodeCommand(), Me))
                    ' Passes the name key as the parameter, so editing starts on the node name
                    ' rather than on a metadata field.
                    items.Add(CreateMenuItem("Rename """ & Name & """", New StartEditingMetaData(Me), NodeNameMetaDataKey))
                    items.Add(CreateMenuItem("Delete """ & Name & """", New DeleteNodeCommand(selection)))
                    items.Add(New Separator())
                    If CanMark Then
                        Dim markItem As MenuItem = CreateMenuItem("Mark", New MarkNodeCommand(selection(0)))
                        markItem.IsChecked = selection(0).IsMarked
                        items.Add(markItem)
                    End If
                    If CurrentMarkedNodes.MarkedNodes.Count > 0 Then
                        items.Add(CreateMenuItem("Clear All Marks", New ClearMarksCommand(Me)))
                    End If
                    ' Avoids two separators in a row when no mark items followed the separator
                    ' added after Delete.
                    If items.Last().GetType() IsNot GetType(Separator) Then
                        items.Add(New Separator())
                    End If
                    items.Add(CreateMenuItem("Create Backup...", New CreateArchiveCommand(Me, True)))
                    If MyEclipseNode.IsFolder Then
                        items.Add(CreateMenuItem("Archive...", New CreateArchiveCommand(Me, False)))
                    End If
                    ' Offered only when a FusionFile preference is set and the node's stereotype
                    ' is ST_Report.
                    If Not String.IsNullOrEmpty(Globals.SharedPreferencesViewModel.FusionFile) AndAlso MyEclipseNode.NodeType.Stereotype = ST_Report Then
                        If items.Last().GetType() IsNot GetType(Separator) Then
                            items.Add(New Separator())
                        End If
                        items.Add(CreateMenuItem("Export to Fusion", New ExportToFusionCommand()))
                    End If
                    ' Each backup appears in both a Restore and a Delete submenu. The label is the
                    ' file name from index 15 on, plus the date that Globals.StringToDate reads
                    ' from the file name. An entry whose name is too short or whose date fails to
                    ' parse throws and is skipped silently.
                    Dim backups As List(Of String) = MyEclipseNode.GetBackupReferences()
                    If backups.Count > 0 Then
                        items.Add(New Separator())
                        Dim restoreMenu As New MenuItem()
                        restoreMenu.Header = "Restore Backup"
                        items.Add(restoreMenu)
                        For Each backup As String In backups
                            Try
                                Dim backupDate As DateTime = Globals.StringToDate(Path.GetFileName(backup))
                                restoreMenu.Items.Add(CreateMenuItem(Path.GetFileName(backup).Substring(15) & " (" & backupDate.ToShortDateString() & " " & backupDate.ToShortTimeString() & ")", New RestoreNodeCommand(selection(0), backup)))
                            Catch ex As Exception
                            End Try
                        Next
                        items.Add(New Separator())
                        Dim deleteMenu As New MenuItem()
                        deleteMenu.Header = "Delete Backup"
                        items.Add(deleteMenu)
                        For Each backup As String In backups
                            Try
                                Dim backupDate As DateTime = Globals.StringToDate(Path.GetFileName(backup))
                                deleteMenu.Items.Add(CreateMenuItem(Path.GetFileName(backup).Substring(15) & " (" & backupDate.ToShortDateString() & " " & backupDate.ToShortTimeString() & ")", New DeleteBackupCommand(selection(0), backup)))
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
                Return items
            End Get
        End Property

        ''' <summary>
        ''' Overridable so that subclasses can report a different creation time.
        ''' </summary>
        Public Overridable ReadOnly Property Created As DateTime
            Get
                Return MyEclipseNode.CreatedTime
            End Get
        End Property

        Public Overridable ReadOnly Property Modified As DateTime
            Get
                Return MyEclipseNode.ModifiedTime
            End Get
        End Property

        ''' <summary>
        ''' Wraps the base Image source in a new Image control on every read.
        ''' </summary>
        Public ReadOnly Property IconImage As System.Windows.Controls.Image
            Get
                Return New System.Windows.Controls.Image With {.Source = Image}
            End Get
        End Property

        ''' <summary>
        ''' A Nothing parent stays Nothing. A parent that is not an EclipseNodeTreeViewModel makes
        ''' CType throw InvalidCastException.
        ''' </summary>
        Friend Sub New(parent As EclipseNodeViewModel, eclipseNode As EclipseNodeBaseClass)
            MyBase.New(eclipseNode)
            MyParent = CType(parent, EclipseNodeTreeViewModel)
            For Each imageType As EclipseFileImage In NodeAndFileTypes.EclipseFileImages
                MyFileImages.Add(New FileImage(imageType))
            Next
        End Sub

        Public ReadOnly Property Parent As EclipseNodeTreeViewModel
            Get
                Return MyParent
            End Get
        End Property

        ''' <summary>
        ''' If the node type opens in another host application (names compared case-insensitively),
        ''' it launches that application and stops. Otherwise an expandable node expands its parent
        ''' and itself and becomes selected. The browser always gets the edit event at the end.
        ''' </summary>
        Public Overridable Sub Open()
            If MyEclipseNode.NodeType.OpensInHostApplication IsNot Nothing AndAlso MyEclipseNode.NodeType.OpensInHostApplication.Name.ToLower() <> Globals.HostApplicationName.ToLower() Then
                MyEclipseNode.NodeType.OpensInHostApplication.OpenHostApp()
                Return
            End If
            If MyEclipseNode.NodeType.CanExpand Then
                If MyParent IsNot Nothing Then
                    MyParent.IsExpanded = True
                    MyParent.RaisePropertyChanged("IsExpanded")
                End If
                ' The base IsExpanded setter ignores writes, so the change notification is raised
                ' explicitly for subclasses that store the value.
                IsExpanded = True
                RaisePropertyChanged("IsExpanded")
                IsSelected = True
            End If
            Globals.CurrentBrowser.RaiseEditNodeEvent(MyEclipseNode.Stereotype, MyEclipseNode.ID)
        End Sub

        ''' <summary>
        ''' Like the other navigation commands below, it returns a new command object on each read.
        ''' </summary>
        Public ReadOnly Property RefreshTreeNode As ICommand
            Get
                Return New RefreshTreeNodeCommand()
            End Get
        End Property

        Public ReadOnly Property SelectParentNode As ICommand
            Get
                Return New SelectParentNodeCommand()
            End Get
        End Property

        Public ReadOnly Property SelectLastNode As ICommand
            Get
                Return New SelectLastNodeCommand()
            End Get
        End Property

        Public ReadOnly Property SelectNextNode As ICommand
            Get
                Return New SelectNextNodeCommand()
            End Get
        End Property

        ''' <summary>
        ''' Always True.
        ''' </summary>
        Public ReadOnly Property ItemIsChecked As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CycleMetaDataCommand As CycleMetaDataCommand
            Get
                Return New CycleMetaDataCommand(Me)
            End Get
        End Property

        ''' <summary>
        ''' Default indexed property: index 0 gives unused markers, 1 total gaps and 2 percent
        ''' labelled. A missing or unparsable value, or any other index, gives the fallback text.
        ''' For example, TOTALGAPS = "12" gives "The total number of gaps in this trial is 12."
        ''' </summary>
        Default Public ReadOnly Property QualityToolTip(index As Integer) As String
            Get
                Dim quality As Integer = GetQualityNumber(index)
                If quality >= 0 Then
                    Select Case index
                        Case 0
                            Return "This trial has " & quality.ToString() & " unused markers."
                        Case 1
                            Return "The total number of gaps in this trial is " & quality.ToString() & "."
                        Case 2
                            Return quality.ToString() & "% of markers in this trial are labeled."
                    End Select
                End If
                Return "No quality information available."
            End Get
        End Property

        ''' <summary>
        ''' Linear interpolation per channel, with fraction clamped to 0..1 and an opaque result.
        ''' Convert.ToByte rounds to the nearest whole number, ties to even. Halfway from green
        ''' (82,229,56) to yellow (255,212,0) gives (168.5, 220.5, 28), which becomes (168, 220,
        ''' 28).
        ''' </summary>
        Private Function GetInterpolatedColour(c1 As Color, c2 As Color, fraction As Double) As Color
            If fraction < 0.0 Then
                fraction = 0.0
            End If
            If fraction > 1.0 Then
                fraction = 1.0
            End If
            Dim r As Double = Convert.ToDouble(c1.R) + (Convert.ToDouble(c2.R) - Convert.ToDouble(c1.R)) * fraction
            Dim g As Double = Convert.ToDouble(c1.G) + (Convert.ToDouble(c2.G) - Convert.ToDouble(c1.G)) * fraction
            Dim b As Double = Convert.ToDouble(c1.B) + (Convert.ToDouble(c2.B) - Convert.ToDouble(c1.B)) * fraction
            Return Color.FromRgb(Convert.ToByte(r), Convert.ToByte(g), Convert.ToByte(b))
        End Function

        ''' <summary>
        ''' Index 0 is red when any marker is unused and green at zero. Index 1 goes
        ''' green→yellow→red as gaps rise from 0 through 50 to 100 and stays red above 100. Index 2
        ''' goes red→yellow→green as the percentage rises. With no quality value the brush is fully
        ''' transparent. For example, 25 gaps gives fraction 0.5, which is (168, 220, 28).
        ''' </summary>
        Public ReadOnly Property QualityColour(index As Integer) As SolidColorBrush
            Get
                Dim red As Color = Color.FromRgb(255, 63, 31)
                Dim yellow As Color = Color.FromRgb(255, 212, 0)
                Dim green As Color = Color.FromRgb(82, 229, 56)
                Dim quality As Integer = GetQualityNumber(index)
                Dim result As Color = Color.FromArgb(0, 0, 0, 0)
                If quality >= 0 Then
                    Select Case index
                        Case 0
                            If quality >= 1 Then
                                result = red
                            Else
                                result = green
                            End If
                        Case 1
                            If quality <= 50 Then
                                result = GetInterpolatedColour(green, yellow, quality / 50.0)
                            Else
                                result = GetInterpolatedColour(yellow, red, (quality - 50.0) / 50.0)
                            End If
                        Case 2
                            If quality <= 50 Then
                                result = GetInterpolatedColour(red, yellow, quality / 50.0)
                            Else
                                result = GetInterpolatedColour(yellow, green, (quality - 50.0) / 50.0)
                            End If
                    End Select
                End If
                Return New SolidColorBrush(result)
            End Get
        End Property

        ''' <summary>
        ''' Picks opaque black or white text to contrast with QualityColour. Black is used for 0
        ''' unused markers, fewer than 50 gaps or more than 50 percent labelled, and white
        ''' otherwise; exactly 50 gives white for both index 1 and index 2. With no value the brush
        ''' is transparent.
        ''' </summary>
        Public ReadOnly Property QualityForeColour(index As Integer) As SolidColorBrush
            Get
                Dim quality As Integer = GetQualityNumber(index)
                Dim result As Color = Color.FromArgb(0, 0, 0, 0)
                If quality >= 0 Then
                    Select Case index
                        Case 0
                            If quality = 0 Then
                                result = Color.FromArgb(255, 0, 0, 0)
                            Else
                                result = Color.FromArgb(255, 255, 255, 255)
                            End If
                        Case 1
                            If quality < 50 Then
                                result = Color.FromArgb(255, 0, 0, 0)
                            Else
                                result = Color.FromArgb(255, 255, 255, 255)
                            End If
                        Case 2
                            If quality > 50 Then
                                result = Color.FromArgb(255, 0, 0, 0)
                            Else
                                result = Color.FromArgb(255, 255, 255, 255)
                            End If
                    End Select
                End If
                Return New SolidColorBrush(result)
            End Get
        End Property

        ''' <summary>
        ''' Reads the value under the stereotype plus "_INFO" with a fixed key per index. Any
        ''' exception or unknown index leaves rawValue as "", so TryParse fails and -1 is returned.
        ''' Callers treat every negative number as "no data", including a stored negative value.
        ''' </summary>
        Private Function GetQualityNumber(index As Integer) As Integer
            Dim rawValue As String = ""
            Dim quality As Integer
            Try
                Select Case index
                    Case 0
                        rawValue = MetaDataValue(MyEclipseNode.Stereotype & "_INFO", "UNUSEDMARKERS")
                    Case 1
                        rawValue = MetaDataValue(MyEclipseNode.Stereotype & "_INFO", "TOTALGAPS")
                    Case 2
                        rawValue = MetaDataValue(MyEclipseNode.Stereotype & "_INFO", "MARKERSLABELED")
                End Select
            Catch ex As Exception
            End Try
            quality = -1
            If Integer.TryParse(rawValue, quality) Then
                Return quality
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Appends "%" only for index 2 and returns "" when there is no value, so empty cells show
        ''' no text.
        ''' </summary>
        Public ReadOnly Property QualityText(index As Integer) As String
            Get
                Dim quality As Integer = GetQualityNumber(index)
                If quality >= 0 Then
                    If index = 2 Then
                        Return quality.ToString() & "%"
                    Else
                        Return quality.ToString()
                    End If
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reference comparison with the single TrialNodeType instance, not a stereotype check.
        ''' </summary>
        Public ReadOnly Property IsTrial As Boolean
            Get
                Return MyEclipseNode.NodeType Is NodeAndFileTypes.TrialNodeType
            End Get
        End Property

        Public ReadOnly Property StartEditingMetaData As StartEditingMetaData
            Get
                Return New StartEditingMetaData(Me)
            End Get
        End Property

        Public ReadOnly Property StopEditingMetaData As StopEditingMetaData
            Get
                Return New StopEditingMetaData(Me)
            End Get
        End Property

        ''' <summary>
        ''' Reads the "PATH" key with an empty first argument.
        ''' </summary>
        Public ReadOnly Property ArchivedDataPath As String
            Get
                Return MyEclipseNode.MetaDataValue("", "PATH")
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for archived nodes. Otherwise each FileImage is updated in place from
        ''' the node's current AssociatedFiles, and the same collection instance is returned.
        ''' </summary>
        Public ReadOnly Property Images As ObservableCollection(Of FileImage)
            Get
                If MyEclipseNode.NodeType.Stereotype = ST_Archived Then
                    Return Nothing
                Else
                    Dim associatedFileGroups As List(Of EclipseFileGroup) = MyEclipseNode.AssociatedFiles
                    For Each imageItem As FileImage In MyFileImages
                        imageItem.Update(associatedFileGroups)
                    Next
                    Return MyFileImages
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reloads the node, then raises an empty property name, which WPF bindings take to mean
        ''' that every property may have changed.
        ''' </summary>
        Public Sub UpdateNode()
            MyEclipseNode.Update()
            RaisePropertyChanged("")
        End Sub

        ''' <summary>
        ''' This and the next two members do nothing in the base class and are overridden by nodes
        ''' that hold children.
        ''' </summary>
        Friend Overridable Sub ClearChildren()
        End Sub

        Friend Overridable Sub ClearDummy()
        End Sub

        Friend Overridable Sub RemoveChild(child As EclipseNodeViewModel)
        End Sub

        ''' <summary>
        ''' Compares case-insensitively with ToLower against every file name in every associated
        ''' file group, then against the node Name. For example, "WALK01.X" matches an entry
        ''' "walk01.x" or a node named "Walk01.x".
        ''' </summary>
        Public Function IsFileAssociatedWithMe(filename As String) As Boolean
            For Each fileGroup As EclipseFileGroup In AssociatedFiles
                For Each entry As EclipseFilename In fileGroup.Filenames
                    If entry.Filename.ToLower() = filename.ToLower() Then
                        Return True
                    End If
                Next
            Next
            If Name.ToLower() = filename.ToLower() Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class
End Namespace
