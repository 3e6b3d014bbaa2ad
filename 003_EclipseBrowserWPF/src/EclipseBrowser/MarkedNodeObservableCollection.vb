Imports System.Collections.ObjectModel
Imports System.Xml.Linq
Imports System.IO
Imports System.Threading

Namespace EclipseBrowser
''' <summary>
''' Holds the shared list of marked nodes and mirrors it to CurrentlyMarkedNodes.xml in public
''' documents. The list is reloaded whenever that file changes on disk.
''' </summary>
Friend Class MarkedNodeObservableCollection
    Private MyMarkedNodes As New ObservableCollection(Of EclipseNodeViewModel)
    Private MyXML As XElement
    Private MyIsInitializing As Boolean = False         'Flag that prevents saving the xml when initializing the observable collection from the xml file
    Private MyFileWatcher As System.IO.FileSystemWatcher = Nothing
    Private MyFileWatcherTimer As System.Timers.Timer = Nothing
    Private MyTimerMutex As New Mutex

    Public Sub InitializeFromFile()
        Try
            ' Dropping the timer lets the next Changed event start a fresh one, since the callback
            ' only creates a timer when none exists.
            If MyFileWatcherTimer IsNot Nothing Then
                MyFileWatcherTimer.Dispose()
                MyFileWatcherTimer = Nothing
            End If
            ' While the flag is set, SaveXML writes nothing, so loading never rewrites the file it
            ' is reading.
            If MyIsInitializing Then Exit Sub           'Don't recurse
            MyIsInitializing = True
            ' The watcher is shut down during the load and recreated at the end.
            If MyFileWatcher IsNot Nothing Then         'Shutdown the file watcher
                MyFileWatcher.Dispose()
                MyFileWatcher = Nothing
            End If
            ' Snapshot of current marks. Entries found in the file are set to Nothing; those left
            ' over are no longer listed and are unmarked below. An empty collection gives a
            ' zero-length array.
            Dim items(MyMarkedNodes.Count - 1) As EclipseNodeViewModel
            MyMarkedNodes.CopyTo(items, 0)
            Dim FileName As String = Path.Combine(GetPublicDocumentsFolder(True), MarkedNodesFilename)
            If File.Exists(FileName) Then
                MyXML = XDocument.Load(FileName).Root
                For Each xe As XElement In (From p In MyXML.Descendants("MarkedNode") Select p)
                    Dim IsFound As Boolean = False
                    For index As Integer = 0 To items.Length - 1
                        If items(index) IsNot Nothing AndAlso items(index).MetaDataFilePath = xe.@MarkedNodePath Then
                            items(index) = Nothing
                            IsFound = True
                            Exit For
                        End If
                    Next
                    If Not IsFound Then
                        Dim CurrentLocationPath As String = Path.GetDirectoryName(xe.@MarkedNodePath)
                        ' The containing folder is loaded first so a view model for the path can
                        ' exist.
                        CurrentBrowser.SetCurrentFolder(CurrentLocationPath, False)
                        Dim vm As EclipseNodeViewModel = CurrentBrowser.GetEclipseNodeViewModelFromMetaDataFilePath(xe.@MarkedNodePath)
                        If vm IsNot Nothing Then vm.IsMarked = True
                    End If
                Next
            Else
                ' A missing file is created empty, which clears every current mark below.
                MyXML = New XElement(<MarkedNodes></MarkedNodes>)
                MyXML.Save(FileName)
            End If
            For index As Integer = 0 To items.Length - 1
                If items(index) IsNot Nothing Then items(index).IsMarked = False
            Next
        Catch ex As Exception

        Finally
            ' Any error is swallowed. The watcher is recreated after an error too, so later changes
            ' from other instances still reload.
            Try
                If MyFileWatcher Is Nothing Then
                    MyFileWatcher = New System.IO.FileSystemWatcher
                    MyFileWatcher.IncludeSubdirectories = False
                    MyFileWatcher.NotifyFilter = (NotifyFilters.LastWrite Or NotifyFilters.FileName)
                    MyFileWatcher.Path = GetPublicDocumentsFolder(True)
                    MyFileWatcher.Filter = MarkedNodesFilename
                    AddHandler MyFileWatcher.Changed, New FileSystemEventHandler(AddressOf FileWatcherCallback)
                    AddHandler MyFileWatcher.Deleted, New FileSystemEventHandler(AddressOf FileWatcherDeletedCallback)
                    MyFileWatcher.EnableRaisingEvents = True
                End If
            Catch ex As Exception
            End Try
            MyIsInitializing = False
        End Try
    End Sub

    Public Sub FileWatcherCallback(source As Object, e As FileSystemEventArgs)
        'There is a timer associated with the FileWatcher.  This makes sure the the initialize is not called multiple times while
        'you watch the XML file change on the disk.
        If MyFileWatcherTimer Is Nothing Then
            ' A 50 ms delay folds a burst of Changed events into a single reload;
            ' InitializeFromFile disposes the timer.
            MyFileWatcherTimer = New System.Timers.Timer(50)
            AddHandler MyFileWatcherTimer.Elapsed, AddressOf FileWatcherTimerCallback
            MyFileWatcherTimer.Start()
        End If
    End Sub

    Public Sub FileWatcherDeletedCallback(source As Object, e As FileSystemEventArgs)
        ' A deleted file is rewritten from the in-memory list, on the UI thread that changes it.
        Globals.CurrentBrowser.Dispatcher.BeginInvoke(Sub() SaveXML())
    End Sub

    Private Sub FileWatcherTimerCallback()
        ' Elapsed runs on a thread-pool thread, so the reload is marshalled to the UI dispatcher.
        Globals.CurrentBrowser.Dispatcher.BeginInvoke(Sub() InitializeFromFile())
    End Sub

    Public ReadOnly Property MarkedNodes As ObservableCollection(Of EclipseNodeViewModel)
        Get
            Return MyMarkedNodes
        End Get
    End Property

    Friend Sub Add(node As EclipseNodeViewModel)
        ' Duplicates are ignored, and the file is only written when the list changes.
        If MyMarkedNodes.IndexOf(node) < 0 Then
            MyMarkedNodes.Add(node)
            SaveXML()
        End If
    End Sub

    Friend Sub Remove(node As EclipseNodeViewModel)
        If MyMarkedNodes.IndexOf(node) >= 0 Then
            MyMarkedNodes.Remove(node)
            SaveXML()
        End If
    End Sub

    Private Sub SaveXML()
        If Not MyIsInitializing Then
            Try
                MyXML = New XElement(<MarkedNodes></MarkedNodes>)
                For Each vm In MyMarkedNodes
                    ' Reload matches this attribute against each view model's MetaDataFilePath.
                    MyXML.Add(<MarkedNode MarkedNodePath=<%= vm.MetaDataFilePath %>/>)
                Next
                MyXML.Save(Path.Combine(GetPublicDocumentsFolder(True), MarkedNodesFilename))
            Catch ex As Exception
                ' The marks are not saved, so the user is told.
                MessageBox.Show("Error: " & ex.Message, "Marked Nodes Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    Friend Function IndexOf(node As EclipseNodeViewModel) As Integer
        Return MyMarkedNodes.IndexOf(node)
    End Function
End Class
End Namespace
