' View model for one saved search scheme. It wraps the scheme's XElement through the base class,
' builds a SearchQuery from its child entries, and writes the element to a file named after the
' scheme in the public documents search-scheme folder. One constructor starts a new scheme and the
' other loads one from a file. Dirty state is recomputed on each read by comparing the in-memory
' element with the file on disk. UpdateDirtyFlag raises PropertyChanged for NameWithDirtyIndicator
' so bound views read that value again.
Imports EclipseBrowserWPF.EclipseBrowser
Imports System.IO

Friend Class SearchQueryViewModel
    Inherits SearchQueryViewModelBase
    Implements System.ComponentModel.INotifyPropertyChanged

    Private MyName As String

    ''' <summary>
    ''' Starts a new scheme with one child entry, which is marked CurrentlySelected; nothing is
    ''' written to disk until Save.
    ''' </summary>
    Public Sub New(xe As XElement, name As String)
        MyBase.New(xe, Nothing)

        MyName = name
        Me.Add()
        Me.MyChildren.Last.CurrentlySelected = True
    End Sub

    ''' <summary>
    ''' The name is the file name without its extension, so FullPath points back to this file only
    ''' if it sits in the search-scheme folder with SearchSchemeExt. A missing or malformed file
    ''' makes XDocument.Load throw.
    ''' </summary>
    Public Sub New(filePath As String)
        MyBase.New(XDocument.Load(filePath).Root, Nothing)
        MyName = Path.GetFileNameWithoutExtension(filePath)
    End Sub

    Public Sub Add()
        MyChildren.Add(New SearchQueryEntryViewModel(Me))
    End Sub

    Public Function GetSearchQuery() As SearchQuery
        ' The query's return type comes from the ReturnType attribute through ReturnNodeType, and
        ' each child entry then adds its part.
        Dim query As New SearchQuery(ReturnNodeType)
        AddChildQueries(query)
        Return query
    End Function

    Public ReadOnly Property FullPath() As String
        Get
            Return Path.Combine(
                Path.Combine(Globals.GetPublicDocumentsFolder(True), Globals.SearchSchemeFolder),
                Me.MyName & Globals.SearchSchemeExt)
        End Get
    End Property

    Public Overrides Sub UpdateDirtyFlag()
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("NameWithDirtyIndicator"))
    End Sub

    Public Overrides Function Save() As XElement
        ' The base Save runs before MyXE is written, the same order IsDirty uses before its
        ' comparison; its return value is ignored here.
        MyBase.Save()
        MyXE.Save(FullPath)
        UpdateDirtyFlag()

        Return MyXE
    End Function

    Public Property ReturnNodeType As EclipseNodeType
        Get
            ' Looks up the node type whose Stereotype equals the ReturnType attribute; an absent
            ' attribute is compared as Nothing.
            Return NodeAndFileTypes.EclipseNodeTypes.Find(Function(type) type.Stereotype = MyXE.@ReturnType)
        End Get
        Set(value As EclipseNodeType)
            ' Assigning Nothing throws, because Stereotype is read from the value.
            MyXE.@ReturnType = value.Stereotype
        End Set
    End Property

    Public ReadOnly Property IsDirty As Boolean
        Get
            ' Each read calls the base Save and reloads the file. A scheme with no file yet always
            ' counts as dirty, so a new scheme shows as "Name *".
            If File.Exists(FullPath) Then
                MyBase.Save()
                Dim XEonDisk As XElement = XDocument.Load(FullPath).Root

                ' The comparison is on serialized text, so any difference in attributes, order or
                ' content counts as a change.
                If MyXE.ToString = XEonDisk.ToString Then
                    Return False
                End If
            End If

            Return True
        End Get
    End Property

    Public ReadOnly Property NameWithDirtyIndicator As String
        Get
            Return MyName & If(IsDirty, " *", "")
        End Get
    End Property

    Public Overrides Property Name As String
        Get
            Return MyName
        End Get
        Set(value As String)
            ' Renaming changes FullPath but raises no PropertyChanged and leaves the old file
            ' alone; the next Save writes a new file.
            MyName = value
        End Set
    End Property

    Public ReadOnly Property AddNodeCommand As System.Windows.Input.ICommand
        Get
            ' Each read returns a fresh command instance.
            Return New AddNodeCommand
        End Get
    End Property

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
