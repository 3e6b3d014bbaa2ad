' Wraps one column-preference XElement for WPF binding, reading and writing attributes directly on
' that element so that Save only has to rebuild its child elements from the value view models.
' Base-type definitions are read once from XMLDefaults.EclipseColumnBaseTypes into shared lists
' and matched to a column by stripping trailing digits from its Type attribute. Setting BaseType
' rewrites Type, refills the shared-instance key list from that type's static values and raises
' change notifications for the dependent properties. Width merges the XML value with a per-column
' registry value named from ReferenceStereotype and Label.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Xml.Linq

Class ColumnsPreferenceViewModel
    Implements INotifyPropertyChanged

    Private MyValues As New ObservableCollection(Of MetaDataValueViewModel)
    Private MyKeyList As New ObservableCollection(Of String)
    Private MyXE As XElement
    ''' <summary>
    ''' Shared by every instance; it holds only the base types whose Customizable attribute is true
    ''' or absent, and it is what the BaseTypes property exposes for selection.
    ''' </summary>
    Private Shared MySelectableBaseTypes As New List(Of MetaDataBaseType)
    Private Shared MyBaseTypes As New List(Of MetaDataBaseType)
    Public Property ReferenceStereotype As String
    Public Sub New(xe As XElement)
        MyXE = xe
        ' The loop reuses the parameter name as its variable, so MyXE must already hold the
        ' element; Descendants picks up MetaDataValue elements at any depth.
        For Each xe In (From p In MyXE.Descendants(XName.Get("MetaDataValue")) Select p)
            MyValues.Add(New MetaDataValueViewModel(xe))
        Next
        ' Only the first constructed instance fills the shared lists; later instances find
        ' MyBaseTypes non-empty and reuse it.
        If (MyBaseTypes.Count < 1) Then
            For Each typeXe In (From p In XMLDefaults.EclipseColumnBaseTypes.Descendants(XName.Get("ColumnBaseType")) Select p)
                MyBaseTypes.Add(New MetaDataBaseType(typeXe))
                If EclipseBrowser.Globals.GetBoolean(typeXe.@Customizable, True) Then
                    'Only Customizable objects can be selected be the user
                    MySelectableBaseTypes.Add(MyBaseTypes.Last)
                End If
            Next

        End If
        ' This has to run after the shared lists are filled, because it reads BaseType, which
        ' searches MyBaseTypes.
        InitKeyList()
    End Sub

    Public Function Save() As XElement
        ' Removes all child elements but keeps attributes, then appends one saved element per
        ' value in collection order; the same element instance is returned.
        MyXE.Elements.Remove()
        For Each mvv In MyValues
            MyXE.Add(mvv.Save)
        Next
        Return MyXE
    End Function
    Public ReadOnly Property Customizable As Boolean
        Get
            Return Me.BaseType.Customizable
        End Get
    End Property
    Public Property Width As Integer
        Get
            ' Example: with no Width attribute the default is 100, and the registry value
            ' "Doc_Title" is read for stereotype "Doc" and label "Title"; if the key is missing
            ' GetValue yields Nothing, CInt gives 0 and the check below falls back to the XML
            ' value.
            Width = EclipseBrowser.Globals.GetInteger(MyXE.@Width, 100)
            'Note: Width can be temporarely changed by  ColumnChooser
            'Hover over a column header of the ColumData to get (and set) the Width.
            Width = CInt(My.Computer.Registry.GetValue(REG_VALNEBEX_LOCATION, Me.ReferenceStereotype & "_" & Me.Label, Width))
            If Width < 10 Then
                Width = EclipseBrowser.Globals.GetInteger(MyXE.@Width, 100)
            End If
        End Get
        Set(value As Integer)
            ' Writes both stores so the XML value and the registry value stay equal after a set.
            MyXE.@Width = value.ToString
            My.Computer.Registry.SetValue(REG_VALNEBEX_LOCATION, Me.ReferenceStereotype & "_" & Me.Label, value)
        End Set
    End Property
    Public ReadOnly Property IsTemporary As Boolean
        Get
            Return EclipseBrowser.Globals.GetBoolean(MyXE.@Temporary, False)
        End Get
    End Property

    Public ReadOnly Property Index As Integer
        Get
            ' Collects the trailing digits of Type, for example "Text12" gives 12, while a Type
            ' without trailing digits gives 0.
            Dim sIndex As String = ""
            Dim type As String = EclipseBrowser.Globals.GetString(MyXE.@Type, "")
            While Char.IsDigit((type.Last))
                sIndex = type.Last & sIndex
                type = type.Substring(0, type.Length - 1)
            End While
            If sIndex.Length > 0 Then
                Return Integer.Parse(sIndex)
            End If
            Return 0
        End Get
    End Property
    Public Property Label As String
        Get
            Return MyXE.@Label
        End Get
        Set(value As String)
            MyXE.@Label = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Label"))
        End Set
    End Property
    Public Property HeaderText As String
        Get
            ' With no HeaderText attribute the header shows the Label.
            Return If(MyXE.@HeaderText, MyXE.@Label)
        End Get
        Set(value As String)
            MyXE.@HeaderText = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HeaderText"))
        End Set
    End Property

    Public ReadOnly Property BaseTypes As List(Of MetaDataBaseType)
        Get
            Return MySelectableBaseTypes
        End Get
    End Property
    Public ReadOnly Property IsMetaDataKeyEditable As Boolean
        Get
            Return Not (Me.BaseType.FixedMetaDataKeys)
        End Get
    End Property
    Public Property BaseType As MetaDataBaseType
        Get
            ' Strips the same numeric suffix as Index, so "Text12" is looked up as "Text"; Find
            ' returns Nothing when no base type has that name.
            Dim type As String = MyXE.@Type
            While Char.IsDigit((type.Last))
                type = type.Substring(0, type.Length - 1)
            End While
            Return MyBaseTypes.Find(Function(item) item.Name = type)
        End Get
        Set(value As MetaDataBaseType)
            ' Stores the bare base-type name, so any numeric suffix from the old Type, and the
            ' Index derived from it, is replaced.
            MyXE.@Type = value.Name
            Me.InitKeyList()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BaseTypeDescription"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("HasFixedValues"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Key"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("KeyList"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsMetaDataKeyEditable"))
        End Set
    End Property
    Private Sub InitKeyList()
        ' Clears and refills the same collection rather than replacing it, so bindings to KeyList
        ' keep receiving the changes.
        MyKeyList.Clear()
        For Each sv In Me.BaseType.StaticValues
            MyKeyList.Add(sv.Name)
        Next

    End Sub
    Public ReadOnly Property BaseTypeDescription As String
        Get
            'It is not allowed to change BaseTypeDescription
            Return Me.BaseType.Description
        End Get
    End Property
    Public ReadOnly Property KeyList As ObservableCollection(Of String)
        Get
            Return MyKeyList
        End Get
    End Property
    Public Property Key As String
        Get
            ' Falls back to the base type's Key, which is an empty string when that attribute is
            ' absent.
            Return If(MyXE.@Key, Me.BaseType.Key)
        End Get
        Set(value As String)
            ' Nothing happens when the key is unchanged; otherwise the first StaticValue with that
            ' NAME across all base types, not only this column's, supplies PARAMVALUE as Label and
            ' NAME as HeaderText.
            If MyXE.@Key <> value Then
                MyXE.@Key = value
                Dim StaticValues = (From p In XMLDefaults.EclipseColumnBaseTypes.Descendants(XName.Get("StaticValue")) Where p.@NAME = value Select p)
                If StaticValues.Count >= 1 Then
                    If StaticValues(0).@PARAMVALUE IsNot Nothing Then
                        Me.Label = StaticValues(0).@PARAMVALUE
                        Me.HeaderText = StaticValues(0).@NAME
                    End If
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property Values As ObservableCollection(Of MetaDataValueViewModel)
        Get
            Return MyValues
        End Get
    End Property
    Public ReadOnly Property HasFixedValues As Boolean
        Get
            Return Me.BaseType.HasFixedValues
        End Get
    End Property
    Public Property ValuesAreMutuallyExclusive As Boolean
        Get
            Return EclipseBrowser.Globals.GetBoolean(MyXE.@MutuallyExclusive, False)
        End Get
        Set(value As Boolean)
            MyXE.@MutuallyExclusive = value.ToString
        End Set
    End Property

    Public ReadOnly Property AddValueCommand As AddValueCommand
        Get
            ' A new command object is returned on every read of the property.
            Return New AddValueCommand(Me)
        End Get
    End Property

    Public ReadOnly Property RemoveValueCommand As RemoveValueCommand
        Get
            Return New RemoveValueCommand(Me)
        End Get
    End Property

    Public Sub AddValue()
        ' Adds an empty value; it becomes part of the XML only when Save runs.
        MyValues.Add(New MetaDataValueViewModel)
    End Sub
    Public Sub RemoveValue(item As Object)
        ' CType throws if the item is not a MetaDataValueViewModel.
        MyValues.Remove(CType(item, MetaDataValueViewModel))
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class

''' <summary>
''' Read-only view of a ColumnBaseType element, where missing Editable and Customizable attributes
''' count as true and a missing HasFixedValues counts as false.
''' </summary>
Class MetaDataBaseType
    Private MyXE As XElement
    Public Sub New(xe As XElement)
        MyXE = xe
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return MyXE.@Name
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return MyXE.@Description
        End Get
    End Property
    Public ReadOnly Property DisplayType As String
        Get
            Return MyXE.@DisplayType
        End Get
    End Property

    Public ReadOnly Property Editable As Boolean
        Get
            Return EclipseBrowser.Globals.GetBoolean(MyXE.@Editable, True)
        End Get
    End Property
    Public ReadOnly Property Customizable As Boolean
        Get
            Return EclipseBrowser.Globals.GetBoolean(MyXE.@Customizable, True)
        End Get
    End Property
    Public ReadOnly Property Key As String
        Get
            Return If(MyXE.@Key, "")
        End Get
    End Property
    Public ReadOnly Property HasFixedValues As Boolean
        Get
            Return EclipseBrowser.Globals.GetBoolean(MyXE.@HasFixedValues, False)
        End Get
    End Property
    Public ReadOnly Property StaticValues As List(Of StaticValueViewModel)
        Get
            ' The list is rebuilt on every read; when the type defines no StaticValue elements,
            ' one synthesized entry per name in AllMetaDataKeys is used instead.
            Dim lst As New List(Of StaticValueViewModel)
            For Each xe In (From p In MyXE.Descendants(XName.Get("StaticValue")) Select p)
                lst.Add(New StaticValueViewModel(xe))
            Next
            If lst.Count = 0 Then
                For Each key As String In EclipseBrowser.Globals.AllMetaDataKeys
                    lst.Add(New StaticValueViewModel(key))
                Next
            End If
            Return lst
        End Get
    End Property
    Public ReadOnly Property FixedMetaDataKeys As Boolean
        Get
            ' True exactly when StaticValues would come from the element itself, which is why
            ' IsMetaDataKeyEditable only allows free keys for types that fall back to
            ' AllMetaDataKeys.
            Return (From p In MyXE.Descendants(XName.Get("StaticValue")) Select p).Count > 0
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

End Class

''' <summary>
''' Exposes the NAME, GROUP, PARAMETER and TYPE attributes of a StaticValue element, either taken
''' from the defaults XML or built from a bare key name.
''' </summary>
Class StaticValueViewModel
    Private MyXE As XElement
    Public Sub New(xe As XElement)
        MyXE = xe
    End Sub
    Public Sub New(name As String)
        ' The synthesized element carries only the name, with empty GROUP, PARAMETER and TYPE
        ' attributes.
        MyXE = New XElement(<StaticValue NAME=<%= name %> GROUP="" PARAMETER="" TYPE=""></StaticValue>)
    End Sub
    Public ReadOnly Property Name As String
        Get
            Return MyXE.@NAME
        End Get
    End Property
    Public ReadOnly Property Group As String
        Get
            Return MyXE.@GROUP
        End Get
    End Property
    Public ReadOnly Property Parameter As String
        Get
            Return MyXE.@PARAMETER
        End Get
    End Property
    Public ReadOnly Property Type As String
        Get
            Return MyXE.@TYPE
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class
