' Base for the nodes of a search query tree, each backed by an XML element whose child nodes
' become SearchQueryEntryViewModel children with this node as parent. Save rewrites the element's
' child elements from the current Children collection, and the dirty flag is passed up through the
' parents. Shared, lazily filled lists of searchable groups and operators are offered to every
' node.
Imports System.Xml.Linq
Imports System.Collections.ObjectModel
MustInherit Class SearchQueryViewModelBase
    Protected MyChildren As New ObservableCollection(Of SearchQueryEntryViewModel)
    Protected MyXE As XElement
    Protected MyParent As SearchQueryViewModelBase
    Private Shared MySearchableCategories As New ObservableCollection(Of SearchableGroupDefinition)
    Private Shared MyOperators As New List(Of String)

    ReadOnly Shared Property NodeTypes() As List(Of EclipseBrowser.EclipseNodeType)
        Get
            Return EclipseBrowser.NodeAndFileTypes.EclipseNodeTypes
        End Get
    End Property

    ReadOnly Shared Property Categories As ObservableCollection(Of SearchableGroupDefinition)
        Get
            ' Filled on first read from every Group element found at any depth; if the defaults
            ' hold none, the load is tried again on each read.
            If MySearchableCategories.Count = 0 Then
                For Each el As XElement In XMLDefaultsSearch.SearchableItemCodes...<Group>
                    MySearchableCategories.Add(New SearchableGroupDefinition(el))
                Next
            End If
            Return MySearchableCategories
        End Get

    End Property

    ReadOnly Shared Property Operators As List(Of String)
        Get
            If MyOperators.Count = 0 Then
                MyOperators.Add(EclipseBrowser.Globals.OPERATOR_AND)
                MyOperators.Add(EclipseBrowser.Globals.OPERATOR_OR)
            End If
            Return MyOperators
        End Get

    End Property

    'Generic Code
    Protected Sub New(xe As XElement, parent As SearchQueryViewModelBase)
        MyXE = xe
        MyParent = parent
        ' Every child node is wrapped, not only elements, and the order of Children follows the
        ' document.
        For Each ch As XNode In MyXE.Nodes
            MyChildren.Add(New SearchQueryEntryViewModel(ch, Me))
        Next

    End Sub


    Overridable Sub UpdateDirtyFlag()
        ' Passes the call up parent by parent; in this base the root ends the chain doing nothing.
        If Not MyParent Is Nothing Then MyParent.UpdateDirtyFlag()

    End Sub

    Overridable Function CreateSearchQuery() As EclipseBrowser.SearchQueryEntry
        Return Nothing

    End Function


    Protected Sub AddChildQueries(q As EclipseBrowser.SearchQueryBase)
        For Each ch As SearchQueryEntryViewModel In MyChildren
            q.AddChild(ch.CreateSearchQuery)
        Next

    End Sub
    Overridable Function Save() As XElement
        ' Child elements are removed first so the XML mirrors the collection after adds, removals
        ' and reordering.
        MyXE.Elements.Remove()
        For Each ch As SearchQueryEntryViewModel In MyChildren
            MyXE.Add(ch.Save)
        Next
        Return MyXE
    End Function
    Sub RemoveChild(ch As SearchQueryEntryViewModel)
        MyChildren.Remove(ch)
    End Sub

    ReadOnly Property Children As ObservableCollection(Of SearchQueryEntryViewModel)
        Get
            Return MyChildren
        End Get

    End Property

    ReadOnly Property IsFirstChild As Boolean
        Get
            ' True only for the first entry directly under the root node, that is, when the parent
            ' itself has no parent.
            If Not (MyParent Is Nothing) AndAlso (MyParent.MyParent Is Nothing) AndAlso (MyParent.Children(0) Is Me) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Overrides Function ToString() As String
        Return Name
    End Function

    Overridable Property Name As String
        Get
            Return "?"

        End Get
        Set(value As String)

        End Set
    End Property

End Class
