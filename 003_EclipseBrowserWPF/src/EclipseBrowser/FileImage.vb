' Tree-row helpers for file icons and node commands. FileImage wraps one file image, and Update
' matches it by reference against the node's file groups. That match sets visibility and the
' choice of single or multi image, and bindings are then told that every property changed; the
' context menu is rebuilt from the matched group on each read. The command classes act on a node
' view model given at construction or passed as the command parameter: they cycle a metadata
' column through its listed values, start and stop metadata editing, and select or open a node.
' Every CanExecute returns True, and none of these classes raises CanExecuteChanged.
Imports System.ComponentModel
Imports EclipseBrowserWPF.EclipseBrowser
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace EclipseBrowser
    Friend Class FileImage
        Implements INotifyPropertyChanged

        Private MyImage As EclipseFileImage
        Private MyShowMultiImage As Boolean = False
        ''' <summary>
        ''' Hidden until Update finds a matching file group.
        ''' </summary>
        Private MyVisibility As Visibility = Visibility.Hidden
        Private MyEclipseFile As EclipseFileGroup = Nothing

        Public ReadOnly Property Image As ImageSource
            Get
                ' Looks up the image by name in ImageSources; the multi image is used when the
                ' matched group has more than one file name.
                Return ImageSources(If(MyShowMultiImage, MyImage.MultiImageName, MyImage.ImageName))
            End Get
        End Property

        ''' <summary>
        ''' Rebuilt on every read from MyEclipseFile, which Update must have set. The menu has one
        ''' open entry per file name, with the file name as parameter, then a Delete File submenu
        ''' with the same entries, then the tag entries.
        ''' </summary>
        Public ReadOnly Property ContextMenuItems As List(Of Object)
            Get
                Dim M As New List(Of Object)
                For Each FN As EclipseFilename In MyEclipseFile.Filenames
                    M.Add(New MenuItem With {.Header = FN, .Command = New OpenFileCommand(MyEclipseFile), .CommandParameter = FN.Filename})
                Next
                Dim Mdel As New MenuItem With {.Header = "Delete File"}
                For Each FN As EclipseFilename In MyEclipseFile.Filenames
                    Mdel.Items.Add(New MenuItem With {.Header = FN, .Command = New DeleteFileCommand(MyEclipseFile), .CommandParameter = FN.Filename})
                Next
                M.Add(New Separator)
                M.Add(Mdel)

                ' Tag 0 is treated as the master and the others as alternatives. With tags master,
                ' A and B, where only A's tagged file exists, the copy submenu lists A and B, the
                ' overwrite submenu lists A only, and Configure Tag lists all three.
                If MyEclipseFile.FileType.Tags.Length >= 2 Then 'File type supports tagging.
                    'Create copy of tags part.
                    Dim Mcopy As New MenuItem With {.Header = New TextBlock With {.Text = "Create copy of " & MyEclipseFile.FileType.Tags(0).Desc & " with tag "}}
                    For J As Integer = 1 To MyEclipseFile.FileType.Tags.Length - 1
                        Mcopy.Items.Add(New MenuItem With {.Header = New TextBlock With {.Text = MyEclipseFile.FileType.Tags(J).Desc}, .Command = New CopyFileCommand(MyEclipseFile), .CommandParameter = MyEclipseFile.FileType.Tags(J)})
                    Next
                    M.Add(Mcopy)
                    'Overwrite master file with a different tag.
                    Dim Moverwrite As New MenuItem With {.Header = New TextBlock With {.Text = "Overwrite " & MyEclipseFile.FileType.Tags(0).Desc & " with "}}
                    For J As Integer = 1 To MyEclipseFile.FileType.Tags.Length - 1
                        ' Only tags whose tagged file exists on disk can overwrite the master, and
                        ' the submenu is left out when none exist.
                        If File.Exists(MyEclipseFile.TaggedPath(MyEclipseFile.FileType.Tags(J))) Then
                            Moverwrite.Items.Add(New MenuItem With {.Header = New TextBlock With {.Text = MyEclipseFile.FileType.Tags(J).Desc}, .Command = New OverwriteMasterCommand(MyEclipseFile), .CommandParameter = MyEclipseFile.FileType.Tags(J)})
                        End If
                    Next
                    If Moverwrite.Items.Count > 0 Then M.Add(Moverwrite)
                    M.Add(New Separator)
                    'Configure tag settings part (for tagged file types).
                    Dim Mconfig As New MenuItem With {.Header = New TextBlock With {.Text = "Configure Tag"}}
                    For J As Integer = 0 To MyEclipseFile.FileType.Tags.Length - 1
                        Mconfig.Items.Add(New MenuItem With {.Header = New TextBlock With {.Text = MyEclipseFile.FileType.Tags(J).Desc}, .Command = New ConfigureTagsCommand(MyEclipseFile), .CommandParameter = MyEclipseFile.FileType.Tags(J)})
                    Next
                    M.Add(Mconfig)
                End If

                Return M
            End Get

        End Property

        Public ReadOnly Property Visibility As Visibility
            Get
                Return MyVisibility
            End Get
        End Property

        Public Sub Update(associatedFiles As List(Of EclipseFileGroup))
            ' Matches by reference: the group whose file type holds this very image object; the
            ' first such group wins.
            MyEclipseFile = associatedFiles.Find(Function(item) As Boolean
                                                     Return item.FileType.FileImage Is MyImage
                                                 End Function)
            If MyEclipseFile Is Nothing Then
                MyVisibility = Visibility.Hidden
            Else
                MyVisibility = Visibility.Visible
                ' When no group matches, only the visibility changes; the multi-image flag keeps
                ' its last value while the image is hidden.
                MyShowMultiImage = MyEclipseFile.Filenames.Count > 1
            End If
            ' An empty property name tells WPF bindings that all properties changed, so image,
            ' visibility and menu are all read again.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
        End Sub

        Sub New(img As EclipseFileImage)
            MyImage = img
        End Sub

        Public ReadOnly Property EditFile As EditFileCommand
            Get
                ' A new command bound to this image is made on every read.
                Return New EditFileCommand(MyImage)
            End Get
        End Property

        Public ReadOnly Property ShowFileShortcutMenu As ShowFileShortcutMenuCommand
            Get
                Return New ShowFileShortcutMenuCommand(MyImage)
            End Get
        End Property

        ''Allows the image to be sensitive to changes.
        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    End Class

    Friend Class CycleMetaDataCommand : Implements ICommand
        Private MyNode As EclipseNodeViewModel

        Sub New(node As EclipseNodeViewModel)
            MyNode = node
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        ''' <summary>
        ''' Acts only when the parameter is a column view model.
        ''' </summary>
        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            If TypeOf parameter Is EclipseColumnViewModel Then
                Dim Col As EclipseColumnViewModel = parameter
                Dim Values As ObservableCollection(Of MetaDataValueViewModel) = Col.Values
                ' With no listed values, only check-box columns react, flipping the stored value
                ' read as a Boolean with False as fallback; any error is ignored.
                If Values.Count < 1 Then
                    Try
                        If Col.BaseType.DisplayType = "CELLTYPE_CheckBox" Then
                            'One value checkbox, just toggles.
                            MyNode.SetMetaData(Col.MetaDataKey, (Not GetBoolean(MyNode.MetaDataValue("", Col.MetaDataKey), False)).ToString)
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    Dim NodeMetaData As Dictionary(Of String, String) = MyNode.MetaData
                    Dim CurrentMetaValue As String
                    ' An unset key counts as holding the first listed value, so the first use
                    ' moves to the second. If that first value is empty, the key's default is
                    ' stored instead and the cycle stops there.
                    If Not NodeMetaData.ContainsKey(Col.MetaDataKey) Then
                        CurrentMetaValue = Values(0).Value
                        If String.IsNullOrEmpty(CurrentMetaValue) Then 'Need to handled defaulted metadata, set a value just in case.
                            MyNode.SetMetaData(Col.MetaDataKey, XMLDefaults.GetDefaultValue(Col.MetaDataKey))
                            Return
                        End If
                    Else
                        CurrentMetaValue = NodeMetaData(Col.MetaDataKey)
                    End If
                    ' Moves to the value after the current one, wrapping to the first after the
                    ' last; a current value not in the list resets to the first. With Low, Med,
                    ' High, High becomes Low and an unknown value becomes Low. A single-value list
                    ' keeps that value.
                    For J As Integer = 0 To Values.Count - 1
                        If Values(J).Value = CurrentMetaValue Then
                            If J = Values.Count - 1 Then '0 or more than 1 values, increment to following value, wrapping around.
                                MyNode.SetMetaData(Col.MetaDataKey, Values(0).Value)
                            Else
                                MyNode.SetMetaData(Col.MetaDataKey, Values(J + 1).Value)
                            End If
                            Return
                        End If
                    Next
                    MyNode.SetMetaData(Col.MetaDataKey, Values(0).Value)
                End If
            End If
        End Sub
    End Class

    Friend Class StartEditingMetaData : Implements ICommand

        Private MyENVM As EclipseNodeViewModel
        Sub New(envm As EclipseNodeViewModel)
            MyENVM = envm
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' The parameter becomes the key of the metadata entry being edited.
            MyENVM.CurrentlyEditingMetaDataKey = parameter
        End Sub
    End Class

    Friend Class StopEditingMetaData : Implements ICommand

        Private MyNode As EclipseNodeViewModel
        Sub New(node As EclipseNodeViewModel)
            MyNode = node
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Stores the edited value while the key still names the entry, then clears the key. A
            ' parameter of any other type leaves the value unchanged but still ends editing.
            If TypeOf parameter Is MetaDataValueViewModel Then
                MyNode.CurrentlyEditingMetaDataValue = DirectCast(parameter, MetaDataValueViewModel).Value
            ElseIf TypeOf parameter Is String Then
                MyNode.CurrentlyEditingMetaDataValue = parameter
            End If
            MyNode.CurrentlyEditingMetaDataKey = ""
        End Sub
    End Class

    Friend Class SelectThisNodeCommand : Implements ICommand

        Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' First use selects the node; use on a node that is already selected passes its path
            ' to Process.Start to open it.
            If TypeOf parameter Is EclipseNodeViewModelBaseClass Then
                Dim ENVMBC As EclipseNodeViewModelBaseClass = DirectCast(parameter, EclipseNodeViewModelBaseClass)
                If ENVMBC.IsSelected Then
                    Process.Start(ENVMBC.NodePath)
                Else
                    ENVMBC.IsSelected = True
                End If

            End If
        End Sub
    End Class

    Friend Class OpenThisNodeCommand : Implements ICommand

        Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Other parameter types are ignored.
            If TypeOf parameter Is EclipseNodeViewModel Then
                DirectCast(parameter, EclipseNodeViewModel).Open()
            End If
        End Sub
    End Class


End Namespace
