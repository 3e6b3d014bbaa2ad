' Keeps the column layouts for every stereotype and database scheme in one XML file and exposes
' the current layout's columns as a collection view for binding. The constructor loads that file.
' If the file is missing, it first builds one from the defaults and from any *.EclipsePreferences
' files in the public documents folder. Setting Stereotype runs Initialize, which picks or creates
' the Columns element for that stereotype and the current scheme. Initialize then maps its Column
' entries onto the shared defined columns, saves the file if the layout changed and raises a
' reset. Remove, Replace and InsertAfter edit that element and rerun Initialize, so Stereotype
' must be set before they are called; temporary columns live only in the in-memory collection and
' are dropped by the next Initialize.
Namespace EclipseBrowser
Class EclipseAllColumnsViewModel
    Implements System.ComponentModel.ICollectionView, System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Root holding every Columns element across stereotypes and schemes; this whole tree is what
    ''' gets written to Globals.ColumnLayoutXMLPath.
    ''' </summary>
    Private MyAllColumnsLayoutXML As XElement = Nothing
    ''' <summary>
    ''' The Columns element for the current stereotype and scheme, normally a node inside
    ''' MyAllColumnsLayoutXML, so edits made through it land in the saved tree; it stays Nothing
    ''' until Initialize runs.
    ''' </summary>
    Private MyColumnLayoutXML As XElement = Nothing
    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The columns shown: shared instances taken from CurrentlyDefinedColumns in layout order, plus
    ''' any temporary columns added directly.
    ''' </summary>
    Private MySourceCollection As New ObjectModel.ObservableCollection(Of EclipseColumnViewModel)
    Private MyCurrentStereotype As String
    ''' <summary>
    ''' Set by every layout edit and cleared by Initialize once the file has been written, so
    ''' several edits before an Initialize cause a single save.
    ''' </summary>
    Private MyXMLNeedsSaving As Boolean = False
    Public Property Stereotype As String
        Get
            Return MyCurrentStereotype
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing as equal to an empty string, so assigning ""
            ' before any other value does not run Initialize.
            If (MyCurrentStereotype <> value) Then
                MyCurrentStereotype = value
                Call Initialize()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Loads all layouts; on any failure it falls back to the built-in defaults, which are then
    ''' only in memory and not written to disk.
    ''' </summary>
    Public Sub New()

        Try
            If (Not System.IO.File.Exists(Globals.ColumnLayoutXMLPath)) Then
                MyAllColumnsLayoutXML = XMLDefaults.DefaultColumnLayoutXML
                Dim PublicDocuments As String = Globals.GetPublicDocumentsFolder(True)
                ' Each preferences file becomes a SESSION layout whose Scheme is the file name
                ' without extension, e.g. Alpha.EclipsePreferences yields Scheme="Alpha".
                For Each fle In System.IO.Directory.GetFiles(IO.Path.Combine(PublicDocuments), "*.EclipsePreferences")
                    Try
                        'Here we will add any default PreferenceSchemeViewModel that has not yet been saved as a preference Nested XML
                        Dim ThisPreference As New XElement(<Columns Stereotype="SESSION" Scheme=<%= System.IO.Path.GetFileNameWithoutExtension(fle) %>></Columns>)
                        Dim SchemeXML = XDocument.Load(fle).Root

                        ' The file lists columns by a NAME attribute, but layouts store them as
                        ' Type, the attribute the removal and reorder queries match against; names
                        ' the shared preferences do not know are dropped.
                        For Each col In SchemeXML.Elements("Column")
                            If (Globals.SharedPreferencesViewModel.HasColumn(col.@NAME)) Then
                                ThisPreference.Add(New XElement(<Column Type=<%= col.@NAME %>></Column>))
                            End If
                        Next
                        ' A scheme with no recognised columns adds nothing, and a file that fails
                        ' to load or parse is skipped by the empty Catch, so one bad file does not
                        ' stop the others.
                        If (ThisPreference.Elements("Column").Count > 0) Then MyAllColumnsLayoutXML.Add(ThisPreference)
                    Catch ex As Exception

                    End Try
                Next
                MyAllColumnsLayoutXML.Save(Globals.ColumnLayoutXMLPath)
            End If
            ' Reloading from disk, even right after saving, makes the in-memory tree exactly what
            ' the file holds.
            MyAllColumnsLayoutXML = XDocument.Load(Globals.ColumnLayoutXMLPath).Root
        Catch ex As Exception
            MyAllColumnsLayoutXML = XMLDefaults.DefaultColumnLayoutXML
        End Try

    End Sub
    ''' <summary>
    ''' Deletes only the first Column whose Type equals the label and leaves the view untouched, so
    ''' callers can chain edits before one Initialize; it needs MyColumnLayoutXML set, i.e.
    ''' Stereotype assigned first.
    ''' </summary>
    Private Sub RemoveWithoutUpdate(col As EclipseColumnViewModel)

        Dim matches = From p In Me.MyColumnLayoutXML.Elements("Column")
               Where p.@Type = col.Label
               Select p
        If (matches.Count > 0) Then
            matches(0).Remove()
            MyXMLNeedsSaving = True
        End If

    End Sub
    ''' <summary>
    ''' Removing and then rerunning Initialize saves the file and rebuilds the collection; a column
    ''' with no matching entry still triggers the rebuild.
    ''' </summary>
    Public Sub Remove(col As EclipseColumnViewModel)

        Call RemoveWithoutUpdate(col)
        Call Initialize()

    End Sub
    Public Sub Replace(thisColumn As EclipseColumnViewModel, withThisColumn As EclipseColumnViewModel)

        If (thisColumn Is withThisColumn) Then Exit Sub
        ' The query is deferred, so each matches(0) searches again. After the insert it still finds the
        ' old element, because that is the first with the matching Type.
        Dim matches = From p In Me.MyColumnLayoutXML.Elements("Column")
               Where p.@Type = thisColumn.Label
               Select p
        If (matches.Count > 0) Then
            ' Dropping the replacement's own entry first turns the swap into a move, so the column
            ' is not listed twice; e.g. A,B,C with Replace(B, C) becomes A,B.
            Call RemoveWithoutUpdate(withThisColumn)

            ' Inserting next to the old element keeps its slot: continuing the example, C goes
            ' after A giving A,C,B, then B is removed leaving A,C.
            If (matches(0).PreviousNode Is Nothing) Then
                matches(0).AddBeforeSelf(withThisColumn.XML)
            Else
                matches(0).PreviousNode.AddAfterSelf(withThisColumn.XML)
            End If
            matches(0).Remove()
            MyXMLNeedsSaving = True
            Call Initialize()

        End If

    End Sub
    Public Sub InsertAfter(refCol As EclipseColumnViewModel, col As EclipseColumnViewModel)

        ' The column is removed from its old place before being reinserted, so moving it after
        ' itself would only delete it.
        If (col Is refCol) Then Exit Sub
        Call RemoveWithoutUpdate(col)

        Dim matches = From p In Me.MyColumnLayoutXML.Elements("Column")
               Where p.@Type = refCol.Label
               Select p

        If (matches.Count > 0) Then

            ' Example: layout A,B,C with InsertAfter(A, C) first removes C to give A,B, then adds
            ' C after A, giving A,C,B.
            matches(0).AddAfterSelf(col.XML)
        End If
        ' The flag is set even when refCol is not in the layout, in which case col has only been
        ' removed.
        MyXMLNeedsSaving = True
        Call Initialize()

    End Sub
    Public Sub AddTemporaryColumnToBeginning(col As EclipseColumnViewModel)
        ' IndexOf stops the same column being put in front twice; unlike the other edits, this one
        ' is not written to the XML.
        If (MySourceCollection.IndexOf(col) >= 0) Then Exit Sub
        MySourceCollection.Insert(0, col)
        Call NotifyChange()

    End Sub
    Public Sub RemoveTemporaryColumns()
        ' Walking backwards keeps the indexes still to be visited valid after each RemoveAt; no
        ' reset is raised here, although ObservableCollection raises its own change events.
        For i = MySourceCollection.Count - 1 To 0 Step -1
            If (MySourceCollection(i).IsTemporary) Then
                MySourceCollection.RemoveAt(i)
            End If
        Next
    End Sub
    Public Sub AddTemporaryColumnToEnd(col As EclipseColumnViewModel)
        ' No duplicate check is made here, unlike AddTemporaryColumnToBeginning.
        MySourceCollection.Add(col)
        Call NotifyChange()

    End Sub
    ''' <summary>
    ''' Resolves the layout in three steps: an exact stereotype and scheme match, then a copy of any
    ''' layout with the same stereotype, then a copy of the ST_Default defaults.
    ''' </summary>
    Private Sub Initialize()

        Try
            ' With no current database the scheme test is skipped, so any scheme with this
            ' stereotype matches.
            Dim slist = From p In Me.MyAllColumnsLayoutXML.Descendants("Columns") Where p.@Stereotype = Me.Stereotype AndAlso (Globals.SharedPreferencesViewModel.CurrentDB Is Nothing OrElse p.@Scheme = Globals.SharedPreferencesViewModel.CurrentDB.Scheme.Name) Select p
            Me.MyColumnLayoutXML = Nothing


            ' The first match is used as is, so several matches (every scheme, with no database)
            ' make no further copies.
            If (slist.Count >= 1) Then
                MyColumnLayoutXML = slist(0)
                ' A layout with fewer than two columns gets the default columns for its stereotype
                ' appended, or those of the first default layout when there is not exactly one
                ' such default.
                If (MyColumnLayoutXML.Elements("Column").Count < 2) Then
                    slist = From p In XMLDefaults.DefaultColumnLayoutXML.Descendants("Columns") Where p.@Stereotype = Me.Stereotype Select p
                    If (slist.Count = 1) Then
                        For Each col In slist(0).Elements
                            ' LINQ to XML copies an element that already has a parent when it is
                            ' added, so the defaults tree is left unchanged.
                            MyColumnLayoutXML.Add(col)
                        Next
                    Else
                        For Each col In XMLDefaults.DefaultColumnLayoutXML.Descendants("Columns")(0).Elements
                            MyColumnLayoutXML.Add(col)
                        Next
                    End If
                    MyXMLNeedsSaving = True
                End If

            Else
                slist = From p In Me.MyAllColumnsLayoutXML.Descendants("Columns") Where p.@Stereotype = Me.Stereotype Select p
                If (slist.Count >= 1) Then
                    ' Copying the first same-stereotype layout and tagging it with the current
                    ' scheme gives each scheme its own editable layout.
                    Me.MyColumnLayoutXML = New XElement(slist(0))
                    If (Globals.SharedPreferencesViewModel.CurrentDB IsNot Nothing) Then MyColumnLayoutXML.@Scheme = Globals.SharedPreferencesViewModel.CurrentDB.Scheme.Name
                    Me.MyAllColumnsLayoutXML.Add(MyColumnLayoutXML)
                    MyXMLNeedsSaving = True

                End If
            End If
            If (MyColumnLayoutXML Is Nothing) Then
                ' Reached when no layout has this stereotype; this path does not set
                ' MyXMLNeedsSaving, so the new element is written only when a later edit saves the
                ' tree.
                Dim newlist = From p In XMLDefaults.DefaultColumnLayoutXML.Elements("Columns") Where p.@Stereotype = ST_Default Select p
                Dim defaultColumns = newlist(0)
                Me.MyColumnLayoutXML = New XElement(<Columns Stereotype=<%= Stereotype %>></Columns>)
                For Each col In defaultColumns.Elements
                    MyColumnLayoutXML.Add(New XElement(col))
                Next
                Me.MyAllColumnsLayoutXML.Add(MyColumnLayoutXML)
            End If
            MySourceCollection.Clear()
            For Each columnxml In MyColumnLayoutXML.Descendants("Column")
                For Each defcolx In Globals.SharedPreferencesViewModel.CurrentlyDefinedColumns
                    ' A Column entry is matched by its Type attribute, or by Label when Type is
                    ' absent; entries with no defined column are skipped, and only the first
                    ' matching definition is used.
                    If (defcolx.Label = If(columnxml.@Type, columnxml.@Label)) Then
                        ' The shared column objects are changed in place, so their stereotype and
                        ' width follow whichever layout was initialized last.
                        defcolx.ReferenceStereotype = Me.MyCurrentStereotype
                        If (columnxml.@Width IsNot Nothing) Then defcolx.Width = Globals.GetInteger(columnxml.@Width, 100)
                        MySourceCollection.Add(defcolx)
                        Exit For
                    End If
                Next
            Next
            ' If no entry matched, the first two default column types are shown so the view is
            ' never empty.
            If (MySourceCollection.Count = 0) Then
                'Add in the defaults
                MySourceCollection.Add(New EclipseColumnViewModel(XMLDefaults.EclipseColumnDefaultTypes.Descendants("ColumnType")(0)))
                MySourceCollection.Add(New EclipseColumnViewModel(XMLDefaults.EclipseColumnDefaultTypes.Descendants("ColumnType")(1)))
            End If
            If (MyXMLNeedsSaving) Then
                MyAllColumnsLayoutXML.Save(Globals.ColumnLayoutXMLPath)
                MyXMLNeedsSaving = False
            End If

        Catch ex As Exception
            ' On any error the first default layout becomes current, but the collection keeps
            ' whatever was added before the failure.
            MyColumnLayoutXML = XMLDefaults.DefaultColumnLayoutXML.Descendants("Columns")(0)
        End Try


        ' Always raised, even after an error, so bound views re-read the collection.
        Call NotifyChange()
    End Sub

    ''' <summary>
    ''' The bound list is the live ObservableCollection, so its own change events also reach
    ''' listeners.
    ''' </summary>
    Public ReadOnly Property SourceCollection As Collections.IEnumerable Implements System.ComponentModel.ICollectionView.SourceCollection
        Get
            Return MySourceCollection
        End Get
    End Property

    Public Function GetEnumerator() As Collections.IEnumerator Implements System.ComponentModel.ICollectionView.GetEnumerator

    End Function

    ''' <summary>
    ''' A Reset tells listeners to discard their state and re-read the whole collection rather than
    ''' apply individual changes.
    ''' </summary>
    Public Sub NotifyChange()
        RaiseEvent CollectionChanged(Me, New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub
    Public Event CollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Implements System.Collections.Specialized.INotifyCollectionChanged.CollectionChanged

    Public ReadOnly Property CanFilter As Boolean Implements System.ComponentModel.ICollectionView.CanFilter
        Get

        End Get
    End Property

    Public ReadOnly Property CanGroup As Boolean Implements System.ComponentModel.ICollectionView.CanGroup
        Get

        End Get
    End Property

    Public ReadOnly Property CanSort As Boolean Implements System.ComponentModel.ICollectionView.CanSort
        Get

        End Get
    End Property

    Public Function Contains(item As Object) As Boolean Implements System.ComponentModel.ICollectionView.Contains

    End Function

    Public Property Culture As Globalization.CultureInfo Implements System.ComponentModel.ICollectionView.Culture

    Public Event CurrentChanged(sender As Object, e As EventArgs) Implements System.ComponentModel.ICollectionView.CurrentChanged

    Public Event CurrentChanging(sender As Object, e As System.ComponentModel.CurrentChangingEventArgs) Implements System.ComponentModel.ICollectionView.CurrentChanging

    Public ReadOnly Property CurrentItem As Object Implements System.ComponentModel.ICollectionView.CurrentItem
        Get

        End Get
    End Property

    Public ReadOnly Property CurrentPosition As Integer Implements System.ComponentModel.ICollectionView.CurrentPosition
        Get

        End Get
    End Property

    Public Function DeferRefresh() As IDisposable Implements System.ComponentModel.ICollectionView.DeferRefresh

    End Function

    Public Property Filter As Predicate(Of Object) Implements System.ComponentModel.ICollectionView.Filter

    Public ReadOnly Property GroupDescriptions As ObjectModel.ObservableCollection(Of System.ComponentModel.GroupDescription) Implements System.ComponentModel.ICollectionView.GroupDescriptions
        Get

        End Get
    End Property

    Public ReadOnly Property Groups As ObjectModel.ReadOnlyObservableCollection(Of Object) Implements System.ComponentModel.ICollectionView.Groups
        Get

        End Get
    End Property

    Public ReadOnly Property IsCurrentAfterLast As Boolean Implements System.ComponentModel.ICollectionView.IsCurrentAfterLast
        Get

        End Get
    End Property

    Public ReadOnly Property IsCurrentBeforeFirst As Boolean Implements System.ComponentModel.ICollectionView.IsCurrentBeforeFirst
        Get

        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean Implements System.ComponentModel.ICollectionView.IsEmpty
        Get

        End Get
    End Property

    Public Function MoveCurrentTo(item As Object) As Boolean Implements System.ComponentModel.ICollectionView.MoveCurrentTo

    End Function

    Public Function MoveCurrentToFirst() As Boolean Implements System.ComponentModel.ICollectionView.MoveCurrentToFirst

    End Function

    Public Function MoveCurrentToLast() As Boolean Implements System.ComponentModel.ICollectionView.MoveCurrentToLast

    End Function

    Public Function MoveCurrentToNext() As Boolean Implements System.ComponentModel.ICollectionView.MoveCurrentToNext

    End Function

    Public Function MoveCurrentToPosition(position As Integer) As Boolean Implements System.ComponentModel.ICollectionView.MoveCurrentToPosition

    End Function

    Public Function MoveCurrentToPrevious() As Boolean Implements System.ComponentModel.ICollectionView.MoveCurrentToPrevious

    End Function

    Public Sub Refresh() Implements System.ComponentModel.ICollectionView.Refresh

    End Sub

    Public ReadOnly Property SortDescriptions As System.ComponentModel.SortDescriptionCollection Implements System.ComponentModel.ICollectionView.SortDescriptions
        Get

        End Get
    End Property
End Class
End Namespace
