' Wraps a column preference element so it can act as a WPF list-view column and supply that
' column's context menu. Column builds a GridViewColumn whose header, attached view-model property
' and width are bound to this instance. ColumnShortcutMenu builds its submenus from the shared
' list of defined columns, and each command is given this column. XML writes out only the label,
' and Equals compares columns by label.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace EclipseBrowser


  ' Class used to store column type instances (for both visible column types and non-visible ones)
  Friend Class EclipseColumnViewModel
    Inherits ColumnsPreferenceViewModel

    Public Sub New(ByVal xe As XElement)
      MyBase.New(xe)
    End Sub

    ''' <summary>
    ''' Each read returns a new GridViewColumn, so two reads give separate columns bound to the same
    ''' view model.
    ''' </summary>
    ReadOnly Property Column As GridViewColumn
      Get
        Dim c As New GridViewColumn
        Dim b As New Binding
        b.Source = Me
        b.Path = New PropertyPath("HeaderText")
        b.Converter = New StringToTextBlockConverter
        b.Mode = BindingMode.OneWay
        BindingOperations.SetBinding(c, GridViewColumn.HeaderProperty, b)

        b = New Binding
        b.Source = Me
        b.Mode = BindingMode.OneWay
        ' With no Path set, this binding supplies the view model object itself to the attached
        ' property.
        BindingOperations.SetBinding(c, GridViewColumns.ColumnViewModelProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("Width")
        ' The binding is TwoWay, so when the user resizes the column, the new width is written
        ' back to Width here.
        b.Mode = BindingMode.TwoWay
        BindingOperations.SetBinding(c, GridViewColumn.WidthProperty, b)

        c.CellTemplateSelector = New GridViewTemplateSelector(Me)
        Return c
      End Get
    End Property

    ' For columns, the key is always the meta data key
    ReadOnly Property MetaDataKey As String
      Get
        Return Key
      End Get
    End Property

    Property StaticDataKey As String
      Get
        Return Key
      End Get
      Set(value As String)
        ' Key is assigned only when the new value differs from the current one.
        If StaticDataKey <> value Then
          Key = value
        End If
      End Set
    End Property

    Private Function AddShortcutSubMenu(header As String, cmd As System.Windows.Input.ICommand, bAddCheckMarks As Boolean) As MenuItem
      Dim mnu As New MenuItem, txt As New TextBlock
      txt.Text = header
      mnu.Header = txt
      ' Only editable column types become entries. When bAddCheckMarks is set, the entry for this
      ' column is checked.
      For Each col As EclipseColumnViewModel In Globals.SharedPreferencesViewModel.CurrentlyDefinedColumns
        If col.BaseType.Editable Then
          Dim mi As New MenuItem
          Dim txtblock As New TextBlock
          txtblock.Text = col.Label
          mi.Header = txtblock
          mi.Command = cmd
          mi.CommandParameter = col
          mi.IsChecked = (bAddCheckMarks AndAlso col Is Me)
          mnu.Items.Add(mi)
        End If
      Next
      Return mnu
    End Function

    ReadOnly Property ColumnShortcutMenu As List(Of Object)
      Get
        Dim lst As New List(Of Object)
        ' A non-editable column gets a disabled label and only the insert submenu. An editable
        ' column can also have its type changed or be removed.
        If Not BaseType.Editable Then
          Dim mnu As New MenuItem, txt As New TextBlock
          txt.Text = Label & " is non-editable"
          mnu.Header = txt
          mnu.IsEnabled = False
          lst.Add(mnu)
          lst.Add(New Separator)
          lst.Add(AddShortcutSubMenu("Insert column of type", New AddColumnCommand(Me), False))
        Else
          lst.Add(AddShortcutSubMenu("Set column type", New SelectColumnCommand(Me), True))
          lst.Add(AddShortcutSubMenu("Insert column of type", New AddColumnCommand(Me), False))
          lst.Add(New Separator)
          Dim m As New MenuItem
          m.Header = "Remove column"
          m.Command = New RemoveColumnCommand()
          m.CommandParameter = Me
          lst.Add(m)
        End If
        Return lst
      End Get
    End Property

    ReadOnly Property XML As XElement
      Get
        ' Only Label is written, as the Type attribute, so Width is not part of this element.
        Return New XElement(<Column Type=<%= Label %>/>)
      End Get
    End Property

    ''' <summary>
    ''' Equality is by Label, so this column equals any column or plain string with the same label.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
      If TypeOf obj Is String Then
        Return CStr(obj) = Label
      End If
      If TypeOf obj Is EclipseColumnViewModel Then
        Return CType(obj, EclipseColumnViewModel).Label = Label
      End If
      ' Objects of other types fall back to the base class's equality.
      Return MyBase.Equals(obj)
    End Function

  End Class

End Namespace
