' Wraps one XML entry of a search query tree and maps its category, item, comparison, functions
' and start and end events onto attributes of MyXE. The second constructor rebuilds the definition
' objects from a stored element. Each property setter writes back into MyXE, raises
' PropertyChanged and calls UpdateDirtyFlag. Save stamps the element name and combined ID.
' CreateSearchQuery turns the current state into an engine query, then adds the child queries. Two
' small commands forward to the Add method of whatever view model arrives as the command
' parameter.
Imports System.Diagnostics.CodeAnalysis
Imports System.Xml.Linq

Partial Class SearchQueryEntryViewModel
    Inherits SearchQueryViewModelBase
    Implements System.ComponentModel.INotifyPropertyChanged
    Private MySearchableGroup As SearchableGroupDefinition
    Private MySearchableItem As SearchableItemDefinition
    ''' <summary>
    ''' These defaults are the first entry of each shared list. They stay in place unless the
    ''' constructor finds exactly one stored match, so both events begin on the same first event
    ''' definition.
    ''' </summary>
    Private MyReturnFunction As SearchableFunctionDefinition = SearchableItemDefinition.ReturnFunctions.Item(0)
    Private MyCycleFunction As SearchableCycleFunctionDefinition = SearchableItemDefinition.CycleFunctions.Item(0)
    Private MyStartEvent As SearchableEventDefinition = SearchableItemDefinition.Events.Item(0)
    Private MyEndEvent As SearchableEventDefinition = SearchableItemDefinition.Events.Item(0)

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Plain in-memory flag, never read from or written to MyXE, so it is not kept by Save.
    ''' </summary>
    Public Property CurrentlySelected As Boolean

    ''' <summary>
    ''' A blank entry starts on the first item of the first category.
    ''' </summary>
    Sub New(parent As SearchQueryViewModelBase)
        ' A new element has no ID attribute, so the lookup in the other constructor matches
        ' nothing and leaves the group unset. Because of that, the Category assignment below is
        ' not skipped as a repeat.
        Me.New(New XElement("Entry"), parent)
        Category = Categories(0)
    End Sub

    Sub New(xe As XElement, parent As SearchQueryViewModelBase)
        MyBase.New(xe, parent)
        Try
            For Each category As SearchableGroupDefinition In Categories
                ' The stored ID is the group ID followed by the item ID, as Save writes it. For
                ' group "AB" and item "12", the ID "AB12" gives Substring(0,2)="AB" and
                ' Substring(2,2)="12". A too-short ID makes Substring throw, and the empty Catch
                ' then ends the whole lookup, leaving the remaining fields at their defaults.
                If category.ID = MyXE.@ID.Substring(0, category.ID.Length) Then
                    For Each searchitem As SearchableItemDefinition In category.Items
                        If searchitem.ID = MyXE.@ID.Substring(category.ID.Length, searchitem.ID.Length) Then
                            MySearchableItem = searchitem
                            MySearchableGroup = category
                            ' Only time-series items restore events and functions from attributes.
                            ' Items of any other type keep the first-entry defaults.
                            If MySearchableItem.Type.Name = EclipseBrowser.Globals.TYPENAME_TIMESERIES Then
                                ' An event matches on its current name or its old name. The
                                ' default is replaced only when exactly one event matches.
                                Dim starteventlist = From p In SearchableItemDefinition.Events Where p.Name = MyXE.@StartEvent OrElse p.OldName = MyXE.@StartEvent
                                Dim endeventlist = From p In SearchableItemDefinition.Events Where p.Name = MyXE.@EndEvent OrElse p.OldName = MyXE.@EndEvent
                                If starteventlist.Count = 1 Then MyStartEvent = starteventlist(0)
                                If endeventlist.Count = 1 Then MyEndEvent = endeventlist(0)
                                ' Func2 is rewritten before the cycle-function lookup below, so
                                ' that lookup sees the adjusted code. With both events "None" it
                                ' becomes FUNCTYPE_ALL. With only the end event "None" it becomes
                                ' FUNCTYPE_VALUE.
                                If MyEndEvent.Name = "None" Then
                                    If MyStartEvent.Name = "None" Then
                                        MyXE.@Func2 = EclipseBrowser.Globals.FUNCTYPE_ALL
                                    Else
                                        MyXE.@Func2 = EclipseBrowser.Globals.FUNCTYPE_VALUE
                                    End If
                                End If
                                ' Func1 and Func2 are compared with the Func codes of the shared
                                ' lists, and a definition is taken only on a single match.
                                Dim returnfunctionlist = From p In SearchableItemDefinition.ReturnFunctions Where p.Func = MyXE.@Func1
                                Dim cyclefunctionlist = From p In SearchableItemDefinition.CycleFunctions Where p.Func = MyXE.@Func2
                                If returnfunctionlist.Count = 1 Then MyReturnFunction = returnfunctionlist(0)
                                If cyclefunctionlist.Count = 1 Then MyCycleFunction = cyclefunctionlist(0)
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' The base Save runs first, then the element name comes from the item type's EntryName and the
    ''' ID is rebuilt as group ID plus item ID. If either definition is missing, the exception is
    ''' reported in a message box and Nothing is returned, so callers must handle Nothing.
    ''' </summary>
    Public Overrides Function Save() As XElement
        Try
            MyBase.Save()
            MyXE.Name = MySearchableItem.Type.EntryName
            MyXE.@ID = MySearchableGroup.ID & MySearchableItem.ID
            Return MyXE
        Catch ex As Exception
            System.Windows.MessageBox.Show("Cannot save query: " & ex.Message, "Save error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        End Try
        Return Nothing
    End Function

    Public Overrides Function CreateSearchQuery() As EclipseBrowser.SearchQueryEntry
        Dim query As EclipseBrowser.SearchQueryEntry
        ' The AND flag is passed as a Boolean comparison, the operator as its code string rather
        ' than its display string, and each event as a two-element array of context and label.
        query = New EclipseBrowser.SearchQueryEntry(ANDorOR = EclipseBrowser.Globals.OPERATOR_AND, MySearchableItem.Stereotype, MySearchableItem.Token, MySearchableItem.Component, MySearchableItem.Type.Name, MySearchableItem.Filetype, MySearchableItem.Unit, CStr(ComparisonCodeString), ComparisonValue, MyCycleFunction.Func, MyReturnFunction.Func, {MyStartEvent.Context, MyStartEvent.Label}, {MyEndEvent.Context, MyEndEvent.Label})
        AddChildQueries(query)
        Return query
    End Function

    Public Sub Add()
        ' The child goes through the one-argument constructor, so it starts on the first item of
        ' the first category.
        MyChildren.Add(New SearchQueryEntryViewModel(Me))
        UpdateDirtyFlag()
    End Sub

    Public Sub Remove()
        ' The parent removes this entry from its own children, and the dirty flag is updated
        ' afterwards.
        MyParent.RemoveChild(Me)
        UpdateDirtyFlag()
    End Sub

    ''' <summary>
    ''' The name always comes from the selected item, and assignments to it are ignored.
    ''' </summary>
    Public Overrides Property Name As String
        Get
            If MySearchableItem Is Nothing Then Return ""
            Return MySearchableItem.Name
        End Get
        Set(value As String)
            Exit Property
        End Set
    End Property

    Public Property [ANDorOR] As String
        Get
            Return If(EclipseBrowser.Globals.GetBoolean(MyXE.@AndOperator, True), EclipseBrowser.Globals.OPERATOR_AND, EclipseBrowser.Globals.OPERATOR_OR)
        End Get
        Set(value As String)
            ' Any value other than OPERATOR_AND is stored as the false string, which the getter
            ' reads back as OPERATOR_OR.
            If value = EclipseBrowser.Globals.OPERATOR_AND Then
                MyXE.@AndOperator = EclipseBrowser.Globals.TRUE_STRING
            Else
                MyXE.@AndOperator = EclipseBrowser.Globals.FALSE_STRING
            End If
        End Set
    End Property

    Public Property Category As SearchableGroupDefinition
        Get
            Return MySearchableGroup
        End Get
        Set(value As SearchableGroupDefinition)
            ' A new category resets the item to the group's first item. The operator is then set
            ' to that type's first display string, and the item must be set first because the
            ' ComparisonOperator setter looks up its strings in SearchItem.Type.
            If value Is Nothing OrElse value Is MySearchableGroup Then Exit Property
            MySearchableGroup = value
            SearchItem = MySearchableGroup.Items(0)
            ComparisonOperator = SearchItem.Type.ComparisonShowStrings(0)
            UpdateDirtyFlag()
        End Set
    End Property

    Public Property SearchItem As SearchableItemDefinition
        Get
            Return MySearchableItem
        End Get
        Set(value As SearchableItemDefinition)
            ' Changing the item leaves the stored operator and value in place.
            ' ComparisonCodeString falls back to the new type's first code when the stored code
            ' does not belong to that type.
            If value Is Nothing OrElse MySearchableItem Is value Then Exit Property
            MySearchableItem = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("SearchItem"))
            UpdateDirtyFlag()
        End Set
    End Property

    Private ReadOnly Property ComparisonCodeString As Object
        Get
            ' With no stored operator, or one that is not a code of the item's type, the type's
            ' first code string is used.
            Dim codes = MySearchableItem.Type.ComparisonCodeStrings
            Return If(codes.Contains(MyXE.@ComparisonOperator), MyXE.@ComparisonOperator, codes(0))
        End Get
    End Property

    Public Property ComparisonOperator As String
        Get
            If SearchItem Is Nothing Then Return ""
            ' Code strings and display strings are parallel arrays, so code i is shown as display
            ' string i. For codes {"=", ">"} and display strings {"equals", "greater"}, a stored
            ' ">" gives index 1 and returns "greater".
            Dim typeindex = Array.IndexOf(CType(SearchItem.Type.ComparisonCodeStrings, Array), ComparisonCodeString)
            If typeindex >= 0 Then
                Return SearchItem.Type.ComparisonShowStrings(typeindex)
            End If
            Return SearchItem.Type.ComparisonShowStrings(0)
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) OrElse value = MyXE.@ComparisonOperator Then
                Exit Property
            End If

            ' A display string that is not in the item's list leaves the stored code unchanged,
            ' yet the change notification and dirty update still run.
            Dim Index As Integer = Array.IndexOf(SearchItem.Type.ComparisonShowStrings, value)
            If Index >= 0 Then
                MyXE.@ComparisonOperator = SearchItem.Type.ComparisonCodeStrings(Index)
            End If

            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ComparisonOperator"))
            UpdateDirtyFlag()
        End Set
    End Property

    Public Property ComparisonValue As String
        Get
            Dim sval As String
            ' The number, string and date attributes are read in that order, and the first
            ' non-empty one is returned.
            sval = EclipseBrowser.Globals.GetString(MyXE.@ComparisonNumber, "")
            If Not String.IsNullOrEmpty(sval) Then Return sval
            sval = EclipseBrowser.Globals.GetString(MyXE.@ComparisonString, "")
            If Not String.IsNullOrEmpty(sval) Then Return sval
            sval = EclipseBrowser.Globals.GetString(MyXE.@ComparisonDate, "")
            If Not String.IsNullOrEmpty(sval) Then Return sval
            Return ""
        End Get
        Set(value As String)
            ' All three attributes are cleared first, so at most one holds a value. A value that
            ' fails to parse for the item's type, such as "abc" on a number item, leaves all three
            ' empty, and so does a type not listed below.
            MyXE.@ComparisonNumber = ""
            MyXE.@ComparisonDate = ""
            MyXE.@ComparisonString = ""

            If Not String.IsNullOrEmpty(value) Then
                Dim d As Double
                Dim dt As Date
                Select Case SearchItem.Type.Name
                    Case EclipseBrowser.Globals.TYPENAME_NUMBER, EclipseBrowser.Globals.TYPENAME_TIMESERIES
                        ' The text is stored as typed, not as the parsed result, and TryParse
                        ' reads it with the current culture.
                        If Double.TryParse(value, d) Then
                            MyXE.@ComparisonNumber = value
                        End If
                    Case EclipseBrowser.Globals.TYPENAME_DATETIME
                        If DateTime.TryParse(value, dt) Then
                            MyXE.@ComparisonDate = value
                        End If
                    Case EclipseBrowser.Globals.TYPENAME_TEXT
                        MyXE.@ComparisonString = value
                End Select
            End If

            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ComparisonValue"))
            UpdateDirtyFlag()
        End Set
    End Property

    Public Property ReturnFunction As SearchableFunctionDefinition
        Get
            Return MyReturnFunction
        End Get
        Set(value As SearchableFunctionDefinition)
            ' A null value removes Func1 from the element, but the field keeps its previous
            ' definition, so the getter still returns it.
            If value IsNot Nothing Then
                MyReturnFunction = value
                MyXE.@Func1 = value.Func
            Else
                ClearAttribute("Func1")
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ReturnFunction"))
            UpdateDirtyFlag()
        End Set
    End Property

    Public Property CycleFunction As SearchableCycleFunctionDefinition
        Get
            Return MyCycleFunction
        End Get
        Set(value As SearchableCycleFunctionDefinition)
            ' Same pattern as ReturnFunction, applied to Func2 and the cycle-function field.
            If value IsNot Nothing Then
                MyCycleFunction = value
                MyXE.@Func2 = value.Func
            Else
                ClearAttribute("Func2")
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CycleFunction"))
            UpdateDirtyFlag()
        End Set
    End Property

    Private Sub ClearAttribute(attributeName As String)
        ' Removing an attribute that is absent does nothing.
        If MyXE.Attribute(attributeName) IsNot Nothing Then MyXE.Attribute(attributeName).Remove()
    End Sub

    Public Property StartEvent As SearchableEventDefinition
        Get
            Return MyStartEvent
        End Get
        Set(value As SearchableEventDefinition)
            If value IsNot Nothing Then
                MyStartEvent = value
                ' The event is stored by its current Name. The constructor also accepts OldName,
                ' so an element holding an old name gets the current one only when this setter
                ' runs.
                MyXE.@StartEvent = value.Name
            Else
                ClearAttribute("StartEvent")
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("StartEvent"))
            UpdateDirtyFlag()
        End Set
    End Property

    Public Property EndEvent As SearchableEventDefinition
        Get
            Return MyEndEvent
        End Get
        Set(value As SearchableEventDefinition)
            If value IsNot Nothing Then
                MyEndEvent = value
                MyXE.@EndEvent = value.Name
            Else
                ClearAttribute("EndEvent")
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("EndEvent"))
            UpdateDirtyFlag()
        End Set
    End Property

    Public ReadOnly Property Token As String
        Get
            ' Read straight from the selected item definition.
            Return MySearchableItem.Token
        End Get
    End Property

    Public ReadOnly Property Unit As String
        Get
            Return MySearchableItem.Unit
        End Get
    End Property

    Public ReadOnly Property AddChildCommand As System.Windows.Input.ICommand
        Get
            ' Each read creates a new, stateless command. The entry to act on comes from the
            ' command parameter, not from this view model.
            Return New AddChildCommand
        End Get
    End Property
    Public ReadOnly Property RemoveCommand As System.Windows.Input.ICommand
        Get
            Return New RemoveCommand
        End Get
    End Property
End Class

''' <summary>
''' Always executable, and CanExecuteChanged is never raised. Execute casts the parameter to
''' SearchQueryViewModel and calls its Add, so a parameter of another type throws
''' InvalidCastException.
''' </summary>
Class AddNodeCommand : Implements System.Windows.Input.ICommand
    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged
    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute

        Return True
    End Function
    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        DirectCast(parameter, SearchQueryViewModel).Add()
    End Sub
End Class

''' <summary>
''' Always executable. Execute casts the parameter to SearchQueryEntryViewModel and calls its Add,
''' which appends a new child entry under that entry.
''' </summary>
Class AddChildCommand : Implements System.Windows.Input.ICommand
    Public Event CanExecuteChanged(sender As Object, e As System.EventArgs) Implements System.Windows.Input.ICommand.CanExecuteChanged
    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute

        Return True
    End Function
    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        DirectCast(parameter, SearchQueryEntryViewModel).Add()

    End Sub
End Class
