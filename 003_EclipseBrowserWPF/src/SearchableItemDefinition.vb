' Wraps the XML definitions that drive the search editor: Type entries describing comparisons,
' Group entries holding Item entries, and cycle Event, ReturnFunction and CycleFunction entries.
' Each class reads its attributes straight from its element, and items fall back to their parent
' element for attributes they do not set. Shared lists of events and functions, and each
' instance's list of types, load from XMLDefaultsSearch the first time they are read.
Imports System.Collections.ObjectModel
Class SearchableType
    Dim MyXE As XElement

    Sub New(xe As XElement)
        MyXE = xe

    End Sub
    ReadOnly Property Name As String
        Get
            Return MyXE.@NAME
        End Get
    End Property

    ReadOnly Property EntryName As String
        Get
            Return MyXE.@ENTRYNAME
        End Get
    End Property

    ''' <summary>
    ''' Comma-separated list in the SHOW attribute, e.g. "a,b" gives two strings; the attribute must
    ''' be present, as Split is called on it directly.
    ''' </summary>
    ReadOnly Property ComparisonShowStrings As String()
        Get
            Return MyXE.@SHOW.Split(",")
        End Get

    End Property

    ReadOnly Property ComparisonCodeStrings As String()
        Get
            Return MyXE.@COMP.Split(",")
        End Get

    End Property
End Class

MustInherit Class SearchableBase
    Protected MyXE As XElement
    ''' <summary>
    ''' Per instance, not shared, so every group and item loads its own copy of all Type entries
    ''' from the whole defaults document, not from its own element.
    ''' </summary>
    Protected MySearchableTypes As New List(Of SearchableType)
    ReadOnly Property SearchableTypes As List(Of SearchableType)
        Get
            If MySearchableTypes.Count = 0 Then
                For Each el As XElement In XMLDefaultsSearch.SearchableItemCodes...<Type>
                    MySearchableTypes.Add(New SearchableType(el))
                Next
            End If
            Return MySearchableTypes
        End Get
    End Property
    Sub New(xe As XElement)
        MyXE = xe

    End Sub
    ReadOnly Property ID As String
        Get
            Return MyXE.@ID
        End Get
    End Property

    Overloads Property Name As String
        Get
            Return MyXE.@NAME
        End Get
        Set(value As String)
            MyXE.@NAME = value
        End Set
    End Property
    Overrides Function ToString() As String
        Return Name
    End Function

End Class

Class SearchableItemDefinition
    Inherits SearchableBase
    Private Shared MySearchableFunctions As New List(Of SearchableFunctionDefinition)
    Private Shared MySearchableCycleFunctions As New List(Of SearchableCycleFunctionDefinition)
    Private Shared MySearchableEvents As New List(Of SearchableEventDefinition)
    Private MyGroup As SearchableGroupDefinition

    Shared ReadOnly Property Events As List(Of SearchableEventDefinition)
        Get
            If MySearchableEvents.Count = 0 Then
                ' Loaded once from Event elements anywhere in the cycle definitions; an empty
                ' source retries the load on each read.
                For Each el As XElement In XMLDefaultsSearch.XMLCycleDefinitions...<Event>
                    MySearchableEvents.Add(New SearchableEventDefinition(el))
                Next
            End If
            Return MySearchableEvents
        End Get

    End Property

    Shared ReadOnly Property ReturnFunctions As List(Of SearchableFunctionDefinition)
        Get
            If MySearchableFunctions.Count = 0 Then
                For Each el As XElement In XMLDefaultsSearch.XMLCycleDefinitions...<ReturnFunction>
                    MySearchableFunctions.Add(New SearchableFunctionDefinition(el))
                Next
            End If
            Return MySearchableFunctions
        End Get

    End Property
    Shared ReadOnly Property CycleFunctions As List(Of SearchableCycleFunctionDefinition)
        Get
            If MySearchableCycleFunctions.Count = 0 Then
                For Each el As XElement In XMLDefaultsSearch.XMLCycleDefinitions...<CycleFunction>
                    MySearchableCycleFunctions.Add(New SearchableCycleFunctionDefinition(el))
                Next
            End If
            Return MySearchableCycleFunctions

        End Get
    End Property

    Sub New(xe As XElement)
        MyBase.New(xe)

    End Sub

    ReadOnly Property Token As String
        Get
            Return MyXE.@TOKEN
        End Get
    End Property

    ReadOnly Property Stereotype As String
        Get

            ' If() takes the parent's STEREOTYPE only when this element lacks the attribute; an
            ' empty value on the item is kept.
            Return If(MyXE.@STEREOTYPE, MyXE.Parent.@STEREOTYPE)
        End Get
    End Property
    ReadOnly Property Component As Integer
        Get
            ' COMP here is a number read through Globals.GetInteger with 0 as fallback, unlike the
            ' comma list of the same name on SearchableType.
            Return EclipseBrowser.Globals.GetInteger(MyXE.@COMP, 0)
        End Get
    End Property
    Property Unit As String
        Get

            Return If(MyXE.@UNIT, MyXE.Parent.@UNIT)
        End Get
        Set(value As String)
            ' Writes only to this element, so the item stops inheriting its parent's unit; setting
            ' Nothing removes the attribute and restores the fallback.
            MyXE.@UNIT = value
        End Set
    End Property
    ReadOnly Property Filetype As String
        Get
            Return If(MyXE.@FILETYPE, MyXE.Parent.@FILETYPE)
        End Get

    End Property

    Overloads Property Type As SearchableType
        Get

            ' E.g. an item without TYPE under a parent with TYPE="Num" resolves to the Type entry
            ' named Num; an unknown name makes Find return Nothing.
            Dim typeName As String = If(MyXE.@TYPE, MyXE.Parent.@TYPE)
            If Not typeName Is Nothing Then
                Return SearchableTypes.Find(Function(item) item.Name = typeName)
            Else
                Return Nothing
            End If

        End Get
        Set(value As SearchableType)
            ' Stores only the name, so the getter re-resolves it by lookup; a Nothing value throws
            ' here.
            MyXE.@TYPE = value.Name
        End Set
    End Property


End Class

Class SearchableGroupDefinition
    Inherits SearchableBase
    Private MyItems As New ObservableCollection(Of SearchableItemDefinition)

    Sub New(xe As XElement)
        MyBase.New(xe)

        ' Collects Item elements at any depth under the group, in document order.
        For Each el As XElement In MyXE...<Item>
            MyItems.Add(New SearchableItemDefinition(el))
        Next

    End Sub
    ReadOnly Property Items As ObservableCollection(Of SearchableItemDefinition)
        Get
            Return MyItems
        End Get

    End Property

End Class

Class SearchableEventDefinition
    Protected MyXE As XElement
    Sub New(xe As XElement)
        MyXE = xe
    End Sub
    ReadOnly Property Name As String
        Get
            ' Event and function definitions use mixed-case attribute names such as Name, which
            ' XML treats as distinct from the NAME read by SearchableBase.
            Return MyXE.@Name
        End Get
    End Property
    ReadOnly Property Context As String
        Get
            Return MyXE.@Context
        End Get
    End Property
    ReadOnly Property Label As String
        Get
            Return MyXE.@Label
        End Get
    End Property
    ReadOnly Property OldName As String
        Get
            Return MyXE.@OldName
        End Get
    End Property
    Overrides Function ToString() As String
        Return Name
    End Function
End Class

Class SearchableFunctionDefinition
    Protected MyXE As XElement
    Sub New(xe As XElement)
        MyXE = xe
    End Sub
    Overloads Property Name As String
        Get
            Return MyXE.@Name
        End Get
        Set(value As String)
            MyXE.@Name = value
        End Set
    End Property
    ReadOnly Property Func As String
        Get
            ' Reads the attribute named Function, which differs from the property's own name.
            Return MyXE.@Function
        End Get
    End Property
    Overrides Function ToString() As String
        Return Name
    End Function
End Class

Class SearchableCycleFunctionDefinition
    Inherits SearchableFunctionDefinition
    Sub New(xe As XElement)
        MyBase.New(xe)

    End Sub
    ReadOnly Property EventCount As Integer
        Get
            ' The attribute string is converted to Integer implicitly: a missing attribute gives
            ' 0, and a non-numeric one throws InvalidCastException.
            Return MyXE.@EventCount
        End Get
    End Property
End Class
