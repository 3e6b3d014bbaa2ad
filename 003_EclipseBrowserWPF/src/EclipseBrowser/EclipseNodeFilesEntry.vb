' Three kinds of tree node for a folder-and-file browser. EclipseNodeFolderEntry mirrors a
' directory and fills its children lazily in Expand: it adds subfolders, drops children whose
' folder or files are gone, and gathers loose files into EclipseNodeFilesEntry nodes keyed by base
' name and node type. EclipseNodeFilesEntry has no folder of its own; it stands for one or more
' file groups that share a name. EclipseNodeSearchResultContainer is a folder-like node that
' exists only in memory and holds search hits added through AddChild. New nodes are reported
' through CurrentBrowser.RaiseNodeCreated, and rename and delete act directly on disk.
Imports System.Windows

Namespace EclipseBrowser

    ''' <summary>
    ''' Leaf node backed by the file groups in the inherited MyEclipseFiles list. Expand can attach
    ''' further groups with the same name and type through AddFile.
    ''' </summary>
    Class EclipseNodeFilesEntry
        Inherits EclipseNodeBaseClass

        Public Overrides ReadOnly Property IsFolder As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The node takes its name from this first group, so later groups are matched against that
        ''' name.
        ''' </summary>
        Sub New(parentNode As EclipseNodeBaseClass, file As EclipseFileGroup)
            MyBase.New(parentNode)
            Name = file.Name
            Me.AddFile(file)
        End Sub

        Sub RemoveExtension(p As String)

        End Sub

        ''' <summary>
        ''' The first existing file whose type has ShowModifiedTime decides the result at once;
        ''' otherwise the newest write time wins. With files written at 10:00 and 11:00 and neither
        ''' flagged, the result is 11:00. If the 10:00 file is flagged and comes first, the result
        ''' is 10:00.
        ''' </summary>
        Public Overrides ReadOnly Property ModifiedTime As Date
            Get
                Dim MyLatestModifiedTime As Date = Date.MinValue
                For Each MyList In MyEclipseFiles
                    If IO.File.Exists(MyList.FilePath) Then
                        Dim MyModifiedTime = IO.File.GetLastWriteTime(MyList.FilePath)
                        If MyList.FileType.ShowModifiedTime Then Return MyModifiedTime
                        If MyModifiedTime > MyLatestModifiedTime Then MyLatestModifiedTime = MyModifiedTime
                    End If
                Next
                ' For a Date, Nothing equals Date.MinValue, so this only fails when no listed file
                ' exists on disk; the node then falls back to CreatedTime.
                If MyLatestModifiedTime <> Nothing Then Return MyLatestModifiedTime
                Return Me.CreatedTime
            End Get
        End Property

        Friend Overrides Function Rename(newName As String) As Boolean
            Dim oldName = Me.Name
            Try
                ' Name is changed before the files are renamed. A failure in RenameAssociatedFiles
                ' gives the node and the files already renamed their old name back, and yields False.
                Me.Name = newName
                Me.RenameAssociatedFiles(oldName, newName)
                Return True
            Catch ex As Exception
                Me.Name = oldName
                Me.RenameAssociatedFiles(newName, oldName)
                Return False
            End Try
        End Function

        Public Overrides Sub Delete()
            Try
                ' The pattern matches the name followed by a dot. For the name "Walk1" it takes
                ' "Walk1.c3d" but not "Walk10.c3d". Files go to the recycle bin, and any error is
                ' swallowed.
                For Each file In FastDirectorySearch.FastDirectoryEnumerator.EnumerateFiles(Me.NodePath, Me.Name & ".*")
                    My.Computer.FileSystem.DeleteFile(file.Path, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                Next
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Each group is re-read from disk, and groups left with no files are removed. The loop
        ''' runs backwards so RemoveAt does not skip the next item. Expand uses a True result to
        ''' drop this node.
        ''' </summary>
        Friend Overrides Function ShouldBeDeleted() As Boolean
            For i = MyEclipseFiles.Count - 1 To 0 Step -1
                MyEclipseFiles(i).UpdateFiles()
                If MyEclipseFiles(i).Filenames.Count = 0 Then
                    MyEclipseFiles.RemoveAt(i)
                End If
            Next
            Return MyEclipseFiles.Count = 0
        End Function

    End Class

    ''' <summary>
    ''' In-memory folder for search hits. It has no directory of its own, refuses renames, ignores
    ''' Delete, and reports its creation time as both created and modified time.
    ''' </summary>
    Class EclipseNodeSearchResultContainer
        Inherits EclipseNodeBaseClass

        Private MyChildren As New List(Of EclipseNodeBaseClass)

        Sub New(parentNode As EclipseNodeBaseClass, schemeName As String)
            MyBase.New(parentNode)
            MyCreatedTime = Date.Now
            ' Copies the node type of the node it was created under, so it is handled as that kind
            ' of node.
            MyEclipseNodeType = Parent.NodeType
            Name = schemeName
        End Sub

        Public Overrides ReadOnly Property Children As System.Collections.Generic.List(Of EclipseNodeBaseClass)
            Get
                Return MyChildren
            End Get
        End Property

        Sub AddChild(child As EclipseNodeBaseClass)
            MyChildren.Add(child)
        End Sub

        Public Overrides Sub Delete()

        End Sub
        Public Overrides ReadOnly Property IsFolder As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Stereotype As String
            Get
                Return ST_Search
            End Get
        End Property

        Friend Overrides Function Rename(newName As String) As Boolean
            Return False
        End Function

        Public Overrides Property CreatedTime As Date
            Get
                Return MyCreatedTime
            End Get
            Set(value As Date)

            End Set
        End Property

        Public Overrides ReadOnly Property ModifiedTime As Date
            Get
                Return MyCreatedTime
            End Get
        End Property

        ''' <summary>
        ''' With no folder of its own, it reports the parent's path; this lets path-based calls on
        ''' it resolve to a real directory.
        ''' </summary>
        Public Overrides ReadOnly Property NodePath As String
            Get
                Return MyParentNode.NodePath
            End Get
        End Property

        Public Overrides ReadOnly Property Image As String
            Get
                Return "Search16"
            End Get
        End Property

        Public Overrides Sub RedoSort()
            MyChildren.Sort()
        End Sub

    End Class


    ''' <summary>
    ''' Node for a real directory. Its children are filled only by Expand, which Search,
    ''' GetChildNodeWithNameAndType and the tree call when the list is still empty.
    ''' </summary>
    Class EclipseNodeFolderEntry
        Inherits EclipseNodeBaseClass
        Private MyChildren As New List(Of EclipseNodeBaseClass)
        ''' <summary>
        ''' Nothing is the enum's zero value, which is DriveType.Unknown; the constructor overwrites
        ''' it.
        ''' </summary>
        Private MyDriveType As IO.DriveType = Nothing
        ''' <summary>
        ''' Set the first time HasSubFolder is read. Until then HasChildren answers True, so an
        ''' unscanned folder still looks expandable.
        ''' </summary>
        Private MyHasCheckedForSubFolders As Boolean = False

        ''' <summary>
        ''' Depth-first search. Cancellation is checked at every node before the base test of this
        ''' node. Children are expanded on demand only when the query asks for them. A child that
        ''' returns itself does not end the loop; only a result other than that child is passed up.
        ''' </summary>
        Public Overrides Function Search(currentSearchObject As CurrentSearch) As EclipseNodeBaseClass
            Try
                If currentSearchObject.SearchCancelled Then Return Nothing
                Dim foundComp = MyBase.Search(currentSearchObject)
                CurrentSearchNode = Me
                If foundComp IsNot Nothing Then Return foundComp
                If currentSearchObject.Query.SearchChildren(Me) Then
                    If MyChildren.Count = 0 Then
                        Expand()
                    End If
                    For Each comp In MyChildren
                        foundComp = comp.Search(currentSearchObject)
                        If foundComp IsNot Nothing AndAlso foundComp IsNot comp Then Return foundComp
                    Next
                End If
            Catch ex As Exception
                Throw (ex)
            End Try
            Return Nothing
        End Function

        Public Overrides ReadOnly Property IsFolder As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Children As System.Collections.Generic.List(Of EclipseNodeBaseClass)
            Get
                Return MyChildren
            End Get
        End Property

        ''' <summary>
        ''' Paths are compared without regard to case. A known folder returns False; if its type is
        ''' still unknown, its own files are re-read first so a type can be detected. A new folder
        ''' node returns True.
        ''' </summary>
        Public Function AddChild(subFolder As String) As Boolean
            Dim match = MyChildren.Find(Function(item) item.NodePath.ToLower = subFolder.ToLower())
            If match IsNot Nothing Then
                If match.NodeType Is NodeAndFileTypes.UnknownNodeType AndAlso TypeOf (match) Is EclipseNodeFolderEntry Then
                    DirectCast(match, EclipseNodeFolderEntry).InitFiles()
                End If
                Return False
            Else
                Dim fold = New EclipseNodeFolderEntry(subFolder, Me)
                MyChildren.Add(fold)
                CurrentBrowser.RaiseNodeCreated(fold)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returns the first child of exactly this type, compared by reference, whose name matches
        ''' or whose file groups hold a file with that name.
        ''' </summary>
        Public Overrides Function GetChildNodeWithNameAndType(name As String, type As EclipseNodeType) As Object
            If MyChildren.Count = 0 Then
                Expand()
            End If
            For Each AComp In MyChildren
                If AComp.NodeType Is type Then
                    If AComp.Name = name OrElse AComp.AssociatedFiles.Find(Function(item) item.FindFile(name) IsNot Nothing) IsNot Nothing Then Return AComp
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' With no name given, it tries "New &lt;type&gt;", then appends 1, 2 and so on while a
        ''' directory of that name exists. If "New Trial" and "New Trial1" exist, the result is "New
        ''' Trial2". Only directories are checked, even for types stored as files.
        ''' </summary>
        Public Overrides Function CreateChild(nodeType As EclipseNodeType, Optional name As String = "") As Integer
            Try
                If String.IsNullOrEmpty(name) Then
                    Dim newName As String = "New " & nodeType.NodeType
                    Dim count As Integer = 0
                    Dim number As String = ""
                    While System.IO.Directory.Exists(System.IO.Path.Combine(Me.NodePath, newName & number))
                        count = count + 1
                        number = count.ToString
                    End While
                    name = newName & number
                End If

                ' The metadata file name is the node name, a dot, the type's NodeType text, then
                ' the first metadata extension.
                Dim fileName As String = name + "." & nodeType.NodeType & NodeAndFileTypes.MetaDataFileType.Extensions(0)
                ' An existing child with the same name and type is reused, so calling this twice
                ' only writes a missing metadata file.
                Dim match = Me.Children.Find(Function(item) item.Name = name AndAlso item.NodeType Is nodeType)
                If match Is Nothing Then
                    Dim path As String
                    If nodeType.HasFolder Then
                        path = System.IO.Path.Combine(Me.NodePath, name)
                        System.IO.Directory.CreateDirectory(path)
                        If System.IO.Directory.Exists(path) Then
                            match = New EclipseNodeFolderEntry(path, Me, nodeType)
                        Else
                            ' Nothing converts to 0 for the Integer result, as it does in the
                            ' Catch below.
                            Return Nothing
                        End If
                    Else
                        Dim MyFile As New EclipseFileGroup(fileName, Me)
                        match = New EclipseNodeFilesEntry(Me, MyFile)
                    End If
                    Me.Children.Add(match)
                    CurrentBrowser.RaiseNodeCreated(match)
                End If
                ' The metadata file is only created when missing, so an existing child keeps its
                ' stored values.
                If Not System.IO.File.Exists(System.IO.Path.Combine(match.NodePath, fileName)) Then match.SaveMetaDataFile(System.IO.Path.Combine(match.NodePath, fileName), Nothing)
                Return match.ID
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Answers False only after HasSubFolder has run and Expand has added nothing; the
        ''' HasSubFolder result itself is not read here.
        ''' </summary>
        Public Overrides ReadOnly Property HasChildren As Boolean
            Get
                If MyChildren.Count > 0 Then Return True
                If MyHasCheckedForSubFolders = False Then Return True
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property ModifiedTime As Date
            Get
                Return System.IO.Directory.GetLastWriteTime(Me.NodePath)
            End Get
        End Property

        ''' <summary>
        ''' The drive type passes down from the parent; only a root node uses the argument.
        ''' </summary>
        Sub New(folderPath As String, parentNode As EclipseNodeFolderEntry, Optional type As EclipseNodeType = Nothing, Optional Drive_Type As IO.DriveType = IO.DriveType.Unknown)
            MyBase.New(parentNode)
            If parentNode IsNot Nothing Then
                MyDriveType = parentNode.DriveType
            Else
                MyDriveType = Drive_Type
            End If
            ' For a root such as "C:\", GetFileName would give an empty string, so the full path
            ' becomes the name.
            Me.Name = If(IO.Directory.GetDirectoryRoot(folderPath) = folderPath, folderPath, IO.Path.GetFileName(folderPath))
            If type Is Nothing Then
                MyEclipseNodeType = NodeAndFileTypes.UnknownNodeType
            Else
                MyEclipseNodeType = type
            End If

            InitFiles()
        End Sub

        Public Overrides ReadOnly Property DriveType As System.IO.DriveType
            Get
                Return MyDriveType
            End Get
        End Property

        Public Overrides Sub Update()
            MyBase.Update()
            Me.InitFiles()
        End Sub
        ''' <summary>
        ''' Gathers the files inside this folder that are named after the folder, such as
        ''' "Session1.*", as the node's own file groups. Errors are swallowed, and the list stays as
        ''' far as it got.
        ''' </summary>
        Private Sub InitFiles()
            If System.IO.Directory.Exists(NodePath) Then
                Try
                    Dim Mydirectory = FastDirectorySearch.FastDirectoryEnumerator.EnumerateFiles(Me.NodePath, Me.Name & ".*", IO.SearchOption.TopDirectoryOnly)
                    MyEclipseFiles.Clear()
                    For Each info In Mydirectory
                        AddFile(info.Name)
                    Next
                Catch ex As Exception

                End Try
            End If
        End Sub
        Public Overrides ReadOnly Property HasSubFolder As Boolean
            Get
                Try
                    ' The flag is set before the check, so it is set even when the enumeration
                    ' throws and False is returned.
                    MyHasCheckedForSubFolders = True
                    Return IO.Directory.EnumerateDirectories(Me.NodePath).Any
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        Public Overrides ReadOnly Property HasCheckedForSubFolders As Boolean
            Get
                Return MyHasCheckedForSubFolders
            End Get
        End Property

        Public Overrides Sub RedoSort()
            MyChildren.Sort()
        End Sub

        Public Overrides Sub Expand()
            Try
                ' Expand runs in four passes: add subfolders, prune stale children, group loose
                ' files, then clean trial metadata. It ends with a sort.
                Dim MySubFolders = System.IO.Directory.GetDirectories(Me.NodePath)
                Dim count = 0
                For Each Sdir In MySubFolders
                    Try
                        ' Folders marked with the System attribute are skipped. An error on a
                        ' single folder skips only that folder.
                        If My.Computer.FileSystem.GetDirectoryInfo(Sdir).Attributes And IO.FileAttributes.System Then Continue For
                        AddChild(Sdir)
                        ' Progress is only reported for more than 10 subfolders. With 40, the 10th
                        ' added gives 25 percent.
                        If MySubFolders.Length > 10 Then
                            count += 1
                            CurrentBrowser.ProgressbarPercentage = CInt(100 * count / MySubFolders.Length)
                        End If
                    Catch ex As Exception

                    End Try
                Next

                ' Runs backwards so RemoveAt does not shift unvisited items. A child goes if its
                ' path is gone, or, for any node that overrides ShouldBeDeleted as file entries
                ' do, if it has no files left.
                For i = MyChildren.Count - 1 To 0 Step -1
                    If Not System.IO.Directory.Exists(MyChildren(i).NodePath) Then
                        MyChildren.RemoveAt(i)
                    ElseIf MyChildren(i).ShouldBeDeleted() Then
                        MyChildren.RemoveAt(i)
                    End If
                Next

                Dim folderFiles = FastDirectorySearch.FastDirectoryEnumerator.EnumerateFiles(Me.NodePath)
                For Each foundFile In folderFiles
                    ' Files already held in this folder's own groups, the ones named after the
                    ' folder, are not turned into children.
                    Dim Xmatch = MyEclipseFiles.Find(Function(item) item.FindFile(foundFile.Name) IsNot Nothing)
                    If Xmatch Is Nothing Then
                        If Not EclipseFileGroup.IsValid(foundFile.Name) Then Continue For
                        Dim ReadFile = New EclipseFileGroup(foundFile.Name, Me)
                        ' Unknown file types, and types whose nodes live in their own folder, are
                        ' left to the subfolder pass.
                        If ReadFile.FileType Is Nothing OrElse ReadFile.FileType.NodeType Is Nothing OrElse ReadFile.FileType.NodeType.HasFolder Then Continue For
                        ' Metadata files carry their node type in the file name; other files take
                        ' the type tied to their file type.
                        Dim fileNodeType = If(ReadFile.FileType Is NodeAndFileTypes.MetaDataFileType, NodeAndFileTypes.GetTypeEncodedInFilename(ReadFile.FilePath), ReadFile.FileType.NodeType)
                        ' Files of the same name and file-based type end up in one entry. For
                        ' example, a data file and a metadata file for the same trial share one
                        ' node.
                        Dim MyMatch = MyChildren.Find(Function(item) item.Name = ReadFile.Name AndAlso item.NodeType Is fileNodeType AndAlso
                                                                          Not item.NodeType.HasFolder)
                        If MyMatch Is Nothing Then
                            Dim FileEntry = New EclipseNodeFilesEntry(Me, ReadFile)
                            ' Entries whose type stays unknown are dropped without being reported.
                            If FileEntry.NodeType IsNot NodeAndFileTypes.UnknownNodeType Then
                                MyChildren.Add(FileEntry)
                                CurrentBrowser.RaiseNodeCreated(FileEntry)
                            End If
                        Else
                            MyMatch.AddFile(ReadFile)
                        End If
                    End If
                Next

                ' A trial with no file whose first extension is FILETYPE_C3D has three TRIAL_INFO
                ' values cleared.
                For Each AChild In MyChildren
                    If AChild.Stereotype = ST_Trial Then
                        Dim foundC3d = False
                        For Each EclipseFile In AChild.AssociatedFiles
                            If EclipseFile.FileType.Extensions.Length > 0 AndAlso EclipseFile.FileType.Extensions(0) = FILETYPE_C3D Then
                                foundC3d = True
                                Exit For
                            End If
                        Next
                        If Not foundC3d Then
                            AChild.ClearMetaDataValue("TRIAL_INFO", "UNUSEDMARKERS")
                            AChild.ClearMetaDataValue("TRIAL_INFO", "TOTALGAPS")
                            AChild.ClearMetaDataValue("TRIAL_INFO", "MARKERSLABELED")
                        End If
                    End If
                Next

                MyChildren.Sort()
            Catch ex As Exception

            Finally
                ' The progress bar is reset even when a pass fails; the exception itself is
                ' swallowed.
                CurrentBrowser.ProgressbarPercentage = 0
            End Try
        End Sub

        ''' <summary>
        ''' Renames in two steps: the associated files first, then the folder. If moving the folder
        ''' fails, the files get their old names back, so disk and node stay consistent. The new
        ''' name is trimmed first.
        ''' </summary>
        Friend Overrides Function Rename(newName As String) As Boolean
            Try
                newName = newName.Trim
                Me.RenameAssociatedFiles(Me.Name, newName)
            Catch ex As Exception
                MessageBox.Show("Failed to rename dependant files in folder """ & Me.Name & """. Error message: " & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                                "Please check if these files may be open in another application.", "Rename failed", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End Try

            Try
                Dim OldFolderPath = NodePath
                Dim NewFolderPath = IO.Path.Combine(IO.Path.GetDirectoryName(OldFolderPath), newName)
                ' A name that is unchanged after trimming gives the same path, so no move is tried
                ' and the method still returns True.
                If OldFolderPath <> NewFolderPath Then
                    IO.Directory.Move(OldFolderPath, NewFolderPath)
                    ' For a database folder, the shared preferences are told about the new path.
                    If Me.MyEclipseNodeType.Stereotype = ST_EclipseDB Then SharedPreferencesViewModel.RenameDB(OldFolderPath, NewFolderPath)
                End If
                Return True
            Catch ex As Exception
                MessageBox.Show("Failed to rename folder """ & Me.Name & """. Error message: " & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf &
                                "Please check that other applications that observe this folder (such as Windows Explorer) are closed.", "Rename failed", MessageBoxButton.OK, MessageBoxImage.Error)
                ' Me.Name still holds the old name here, so this undoes the first step.
                Me.RenameAssociatedFiles(newName, Me.Name)
                Return False
            End Try
        End Function

        Public Overrides Sub Delete()
            Try
                ' Deletes the whole directory, content included, to the recycle bin; a failure is
                ' shown to the user instead of being thrown.
                My.Computer.FileSystem.DeleteDirectory(Me.NodePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

        End Sub

    End Class
End Namespace
