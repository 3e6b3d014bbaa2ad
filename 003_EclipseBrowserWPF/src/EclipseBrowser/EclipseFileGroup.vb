Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Linq

Namespace EclipseBrowser
''' <summary>
''' Groups files that share one base name and one file type under a node. Filenames(0) supplies the
''' path, name and extension, so the list must not be empty when those are read.
''' </summary>
Friend Class EclipseFileGroup
    Public Property ParentNode As EclipseNodeBaseClass         'Link back to the node that contains this data
    Public Property FileType As EclipseFileType                'File type object
    Public Property Filenames As New List(Of EclipseFilename)  'List of filenames


    'This indicates the filename is a known type that this app knows about
    Public Shared Function IsValid(name As String) As Boolean
        ' The extension includes its leading dot and is lowercased, so Extensions entries only
        ' match if written that way, e.g. ".txt".
        Dim item = NodeAndFileTypes.EclipseFileTypes.Find(Function(p) Array.IndexOf(p.Extensions, Path.GetExtension(name).ToLower) >= 0)
        Return item IsNot Nothing
    End Function


    'Get the full path to the file.  Note this can not be allowed to change - some other code depends upon this
    'All of the IsValid funcitons test the first filename in the list.  If any of these change, problems could occur.
    'Also, no one outside of this class can change filenames.
    Public ReadOnly Property FilePath As String
        Get
            Return Path.Combine(ParentNode.NodePath, Filenames(0).Filename)
        End Get
    End Property

    'This is used for getting a full path with a tag value inserted.  (used to create filenames for new files)
    Public ReadOnly Property TaggedPath(tag As EclipseFileTag) As String
        Get
            ' Built as NodePath\Name.Tag plus the first file's extension in lowercase; the tag
            ' goes before the extension.
            Return Path.Combine(ParentNode.NodePath, Name & "." & tag.Tag & Path.GetExtension(Filename.Filename).ToLower)
        End Get
    End Property

    'Get the first filename in the list
    Public ReadOnly Property Filename As EclipseFilename
        Get
            Return Filenames(0)
        End Get
    End Property

    'Get BaseName that all other files are named off of
    Public ReadOnly Property Name As String
        Get
            Return Filenames(0).Name
        End Get
    End Property

    'Check all of the filenames in the list and remove any that no longer exists.
    Public Sub UpdateFiles()
        ' Walks backward so RemoveAt does not shift entries not yet checked. Afterwards the list
        ' may be empty.
        For index As Integer = Filenames.Count - 1 To 0 Step -1
            If Not File.Exists(Path.Combine(ParentNode.NodePath, Filenames(index).Filename)) Then Filenames.RemoveAt(index)
        Next
    End Sub

    'Add a new filename to the list, must mactch with the first filename
    Public Sub AddFile(name As String)
        Dim ft As EclipseFileType = NodeAndFileTypes.EclipseFileTypes.Find(Function(p) Array.IndexOf(p.Extensions, Path.GetExtension(name).ToLower) >= 0)
        ' An unknown extension gives Nothing. Once a type is set, such a file is rejected; while
        ' FileType is still Nothing, it is accepted.
        If Me.FileType Is Nothing OrElse Me.FileType Is ft Then       'Only add if the filetype matches
            Me.FileType = ft
            name = Path.GetFileName(name)
            ' This duplicate check is case-sensitive, unlike FindFile.
            Dim item = Filenames.Find(Function(p) p.Filename = name)
            If item Is Nothing Then
                Filenames.Add(New EclipseFilename(name, Me))
                ' Sorting decides which entry becomes Filenames(0), and so what FilePath and Name
                ' return.
                Filenames.Sort()
            End If
        End If
    End Sub

    'FindFile - Returns the EclipseFilename if searchName matches a filename with or without the directory path.
    Public Function FindFile(filename As String) As EclipseFilename
        For Each file In Filenames
            ' Both forms are compared case-insensitively.
            If filename.ToLower = file.Filename.ToLower OrElse filename.ToLower = Path.Combine(ParentNode.NodePath, file.Filename).ToLower Then
                Return file
            End If
        Next
        Return Nothing
    End Function


    'New - Create a new FileGroup
    Public Sub New(name As String, parent As EclipseNodeBaseClass)
        ParentNode = parent
        ' AddFile always adds here, because the list starts empty, so a new group holds exactly
        ' one filename.
        AddFile(name)
    End Sub
End Class
End Namespace
