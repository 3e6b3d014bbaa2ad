' Maintains WPF attached properties that tie a GridView's columns to the browser's tree selection.
' Setting CurrentTreeNode, DisplaySearchPath or DisplayMarkedNodePath on a GridView runs
' SetColumnSource. SetColumnSource reads the shared
' EclipseNodeTreeViewModel.CurrentlySelectedTreeNode and rebuilds the temporary columns of the
' view's EclipseAllColumnsViewModel. That collection lives in a GridViewColumnCollectionBehaviour,
' which GetColumnSource creates on first use and stores on the GridView through
' ColumnCollectionBehaviour, so each view keeps one behaviour. The other properties are get/set
' pairs that hold values on the element for bindings and styles.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Xml.Linq
Imports System.IO
Imports System.IO.Compression

Namespace EclipseBrowser

    Friend Module GridViewColumns

        ''' <summary>
        ''' Attached string registered with ListViewItem as owner, defaulting to Nothing and with no
        ''' change callback, so setting it causes no work in this module.
        ''' </summary>
        Public ReadOnly CurrentActiveColumnProperty As DependencyProperty = DependencyProperty.RegisterAttached( _
                "CurrentActiveColumn", _
                GetType(String), GetType(Controls.ListViewItem),
                New UIPropertyMetadata(Nothing))

        <AttachedPropertyBrowsableForType(GetType(ListViewItem))>
        Public Function GetCurrentActiveColumn(ByVal obj As DependencyObject) As String
            Return DirectCast(obj.GetValue(CurrentActiveColumnProperty), String)
        End Function

        Public Sub SetCurrentActiveColumn(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(CurrentActiveColumnProperty, value)
        End Sub

        ' Using a DependencyProperty as the backing store for CurrentColumn.  This enables animation, styling, binding, etc...
        Public ReadOnly CurrentColumnProperty As DependencyProperty = _
            DependencyProperty.RegisterAttached("CurrentColumn", GetType(EclipseColumnViewModel), GetType(GridViewColumns), New UIPropertyMetadata(Nothing, AddressOf CurrentColumnChanged))

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetCurrentColumn(ByVal obj As DependencyObject) As EclipseColumnViewModel
            Return DirectCast(obj.GetValue(CurrentColumnProperty), EclipseColumnViewModel)
        End Function

        Public Sub SetCurrentColumn(ByVal obj As DependencyObject, ByVal value As EclipseColumnViewModel)
            obj.SetValue(CurrentColumnProperty, value)
        End Sub

        ' Using a DependencyProperty as the backing store for CurrentTreeNode.  This enables animation, styling, binding, etc...
        Public ReadOnly CurrentTreeNodeProperty As DependencyProperty = DependencyProperty.RegisterAttached("CurrentTreeNode", GetType(EclipseNodeViewModel), GetType(GridViewColumns), New UIPropertyMetadata(Nothing, AddressOf CurrentTreeNodeChanged))

        ''' <summary>
        ''' Both flags default to True, and WPF calls a change callback only when the effective
        ''' value changes, so assigning True to a view that never had the flag set does not rebuild
        ''' columns.
        ''' </summary>
        Public ReadOnly DisplaySearchPathProperty As DependencyProperty = DependencyProperty.RegisterAttached("DisplaySearchPath", GetType(Boolean), GetType(GridViewColumns), New UIPropertyMetadata(True, AddressOf DisplaySearchPathChanged))
        Public ReadOnly DisplayMarkedNodePathProperty As DependencyProperty = DependencyProperty.RegisterAttached("DisplayMarkedNodePath", GetType(Boolean), GetType(GridViewColumns), New UIPropertyMetadata(True, AddressOf DisplayMarkedNodePathChanged))

        ''' <summary>
        ''' Links a GridViewColumn to its column view model; the default is Nothing.
        ''' </summary>
        Public ReadOnly ColumnViewModelProperty As DependencyProperty = DependencyProperty.RegisterAttached("ColumnViewModel", GetType(EclipseColumnViewModel), GetType(GridViewColumn), New UIPropertyMetadata(Nothing))

        ''' <summary>
        ''' Caches the behaviour object for each GridView; GetColumnSource fills it lazily, so it
        ''' stays Nothing until the first column rebuild or source request.
        ''' </summary>
        Public ReadOnly ColumnCollectionBehaviourProperty As DependencyProperty = DependencyProperty.RegisterAttached("ColumnCollectionBehaviour", GetType(GridViewColumnCollectionBehaviour), GetType(GridViewColumns), New UIPropertyMetadata(Nothing))

        ' Using a DependencyProperty as the backing store for DisplayMemberFormatMember.  This enables animation, styling, binding, etc...
        Public ReadOnly DisplayMemberFormatMemberProperty As DependencyProperty = DependencyProperty.RegisterAttached("DisplayMemberFormatMember", GetType(String), GetType(GridViewColumns), New UIPropertyMetadata(Nothing, AddressOf DisplayMemberFormatMemberChanged))
        ' Using a DependencyProperty as the backing store for HeaderTextMember.  This enables animation, styling, binding, etc...
        Public ReadOnly HeaderTextMemberProperty As DependencyProperty = DependencyProperty.RegisterAttached("HeaderTextMember", GetType(String), GetType(GridViewColumns), New UIPropertyMetadata(Nothing, AddressOf HeaderTextMemberChanged))
        ' Using a DependencyProperty as the backing store for DisplayMemberMember.  This enables animation, styling, binding, etc...
        Public ReadOnly DisplayMemberMemberProperty As DependencyProperty = DependencyProperty.RegisterAttached("DisplayMemberMember", GetType(String), GetType(GridViewColumns), New UIPropertyMetadata(Nothing, AddressOf DisplayMemberMemberChanged))
        ' Using a DependencyProperty as the backing store for WidthMember.  This enables animation, styling, binding, etc...
        Public ReadOnly WidthMemberProperty As DependencyProperty = DependencyProperty.RegisterAttached("WidthMember", GetType(String), GetType(GridViewColumns), New UIPropertyMetadata(Nothing, AddressOf WidthMemberChanged))

        <AttachedPropertyBrowsableForType(GetType(GridViewColumn))>
        Public Function GetColumnViewModel(ByVal obj As DependencyObject) As EclipseColumnViewModel
            Return DirectCast(obj.GetValue(ColumnViewModelProperty), EclipseColumnViewModel)
        End Function

        Public Sub SetColumnViewModel(ByVal obj As DependencyObject, ByVal value As EclipseColumnViewModel)
            obj.SetValue(ColumnViewModelProperty, value)
        End Sub

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetColumnCollectionBehaviour(ByVal obj As DependencyObject) As GridViewColumnCollectionBehaviour
            Return DirectCast(obj.GetValue(ColumnCollectionBehaviourProperty), GridViewColumnCollectionBehaviour)
        End Function

        Public Sub SetColumnCollectionBehaviour(ByVal obj As DependencyObject, ByVal value As GridViewColumnCollectionBehaviour)
            obj.SetValue(ColumnCollectionBehaviourProperty, value)
        End Sub

        ''' <summary>
        ''' Returns the boxed Boolean typed as Object, so callers must unbox it.
        ''' </summary>
        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetDisplaySearchPath(ByVal obj As DependencyObject) As Object
            Return obj.GetValue(DisplaySearchPathProperty)
        End Function

        Public Sub SetDisplaySearchPath(ByVal obj As DependencyObject, ByVal value As Object)
            obj.SetValue(DisplaySearchPathProperty, value)
        End Sub

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetDisplayMarkedNodePath(ByVal obj As DependencyObject) As Object
            Return obj.GetValue(DisplayMarkedNodePathProperty)
        End Function

        Public Sub SetDisplayMarkedNodePath(ByVal obj As DependencyObject, ByVal value As Object)
            obj.SetValue(DisplayMarkedNodePathProperty, value)
        End Sub

        ''' <summary>
        ''' Typed as Object here, but CurrentTreeNodeChanged casts the stored value to
        ''' EclipseNodeTreeViewModel, so a non-Nothing value of another type makes that callback
        ''' throw.
        ''' </summary>
        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetCurrentTreeNode(ByVal obj As DependencyObject) As Object
            Return obj.GetValue(CurrentTreeNodeProperty)
        End Function

        Public Sub SetCurrentTreeNode(ByVal obj As DependencyObject, ByVal value As Object)
            obj.SetValue(CurrentTreeNodeProperty, value)
        End Sub

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetDisplayMemberFormatMember(ByVal obj As DependencyObject) As String
            Return DirectCast(obj.GetValue(DisplayMemberFormatMemberProperty), String)
        End Function

        Public Sub SetDisplayMemberFormatMember(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(DisplayMemberFormatMemberProperty, value)
        End Sub

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetHeaderTextMember(ByVal obj As DependencyObject) As String
            Return DirectCast(obj.GetValue(HeaderTextMemberProperty), String)
        End Function

        Public Sub SetHeaderTextMember(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(HeaderTextMemberProperty, value)
        End Sub

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetWidthMember(ByVal obj As DependencyObject) As String
            Return DirectCast(obj.GetValue(WidthMemberProperty), String)
        End Function

        Public Sub SetWidthMember(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(WidthMemberProperty, value)
        End Sub

        <AttachedPropertyBrowsableForType(GetType(GridView))>
        Public Function GetDisplayMemberMember(ByVal obj As DependencyObject) As String
            Return DirectCast(obj.GetValue(DisplayMemberMemberProperty), String)
        End Function

        Public Sub SetDisplayMemberMember(ByVal obj As DependencyObject, ByVal value As String)
            obj.SetValue(DisplayMemberMemberProperty, value)
        End Sub

        Private Sub CurrentColumnChanged(ByVal obj As DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)

        End Sub


        Private Sub DisplaySearchPathChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            SetColumnSource(obj)

        End Sub


        Private Sub DisplayMarkedNodePathChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            SetColumnSource(obj)

        End Sub


        ''' <summary>
        ''' Returns the column collection for a view, creating and attaching a
        ''' GridViewColumnCollectionBehaviour on the first call so every later call reuses the same
        ''' SourceCollection. obj must be a GridView the first time, since the DirectCast throws for
        ''' other elements when no behaviour is attached yet.
        ''' </summary>
        Public Function GetColumnSource(ByVal obj As DependencyObject) As EclipseAllColumnsViewModel
            Dim c = GetColumnCollectionBehaviour(obj)
            If c Is Nothing Then
                c = New GridViewColumnCollectionBehaviour(DirectCast(obj, GridView))
                SetColumnCollectionBehaviour(obj, c)
            End If

            Return c.SourceCollection
        End Function

        ''' <summary>
        ''' Rebuilds the temporary columns from the node held in the shared
        ''' CurrentlySelectedTreeNode, not from any value on obj, and does nothing while no node is
        ''' selected. A node showing its search path gets the search stereotype and one column per
        ''' searched variable. Otherwise the node's stereotype is used, and an optional marked-path
        ''' column is put first.
        ''' </summary>
        Friend Sub SetColumnSource(ByVal obj As DependencyObject)
            If EclipseNodeTreeViewModel.CurrentlySelectedTreeNode Is Nothing Then Return

            Dim n = EclipseNodeTreeViewModel.CurrentlySelectedTreeNode
            Try
                If n.DisplaySearchPath Then
                    GetColumnSource(obj).Stereotype = ST_Search

                    ' The cast requires the selected node to be a search container; if it is not,
                    ' the Catch below replaces the search stereotype just set with ST_Default.
                    Dim s = CType(n, EclipseNodeSearchContainerViewModel).SearchedVariables
                    ' Removing temporary columns before adding keeps repeated rebuilds, one per
                    ' property change, from adding the same columns twice.
                    GetColumnSource(obj).RemoveTemporaryColumns()
                    For i As Integer = 0 To s.Count - 1
                        ' Columns are numbered by list position. For SearchedVariables "Force" and
                        ' "Angle(2)", this makes 150-wide columns labelled with those names whose
                        ' Type and Key are SEARCHEDDATA0 and SEARCHEDDATA1, appended in that
                        ' order.
                        Dim v As XElement = <ColumnType Width="150" Label=<%= s(i) %> Type=<%= "SEARCHEDDATA" + i.ToString %> Key=<%= "SEARCHEDDATA" + i.ToString %> Temporary="True"/>

                        Dim c As New EclipseColumnViewModel(New XElement(v))
                        GetColumnSource(obj).AddTemporaryColumnToEnd(c)
                    Next
                Else
                    ' A search node that is not showing its search path takes its parent's
                    ' stereotype, so the view shows that parent type's regular columns instead of
                    ' search columns.
                    GetColumnSource(obj).Stereotype = If(n.Stereotype = ST_Search, n.EclipseNodeParentStereoType, n.Stereotype)
                    GetColumnSource(obj).RemoveTemporaryColumns()
                    ' Whether the marked-path column appears depends on
                    ' CurrentBrowser.ShowMarkedNodesList; the DisplayMarkedNodePath value itself
                    ' is not read, and its callback only triggers this rebuild.
                    If CurrentBrowser.ShowMarkedNodesList Then
                        Dim v As XElement = <ColumnType Width="250" Label="Marked Node Path" Type="MarkedNodePath" Temporary="True"/>

                        Dim vm As New EclipseColumnViewModel(New XElement(v))
                        ' Added at the beginning so it comes before the stereotype's own columns.
                        GetColumnSource(obj).AddTemporaryColumnToBeginning(vm)
                    End If

                End If
            Catch ex As Exception
                ' Any exception from either branch is absorbed here, and the view falls back to
                ' the default stereotype.
                GetColumnSource(obj).Stereotype = ST_Default
            End Try

        End Sub


        ''' <summary>
        ''' Copies the new attached value into the shared CurrentlySelectedTreeNode before
        ''' rebuilding. SetColumnSource reads only that shared field, so swapping these two steps
        ''' would build columns for the previous node.
        ''' </summary>
        Private Sub CurrentTreeNodeChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            EclipseNodeTreeViewModel.CurrentlySelectedTreeNode = DirectCast(GetCurrentTreeNode(obj), EclipseNodeTreeViewModel)

            SetColumnSource(obj)

        End Sub

        Private Sub DisplayMemberFormatMemberChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        End Sub

        Private Sub DisplayMemberMemberChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        End Sub

        Private Sub HeaderTextMemberChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        End Sub

        Private Sub WidthMemberChanged(ByVal obj As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        End Sub

    End Module


End Namespace
