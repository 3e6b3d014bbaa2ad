' Backs a dialog that saves a browser node to a zip or folder copy, or restores it from one. The
' node can be a whole folder or one item's files. Counting, zipping and zip restores run on worker
' threads. These threads write MyFileCount and MyProcessedFileCount, and a 100 ms timer raises
' PropertyChanged so bound progress views refresh. MyIsArchiving works as both a start/stop toggle
' and a cancel flag that the workers poll between files. Status text reaches the UI thread through
' SetMsg. The expected order is construction, then StartCountingFiles, then StartArchiving, which
' may be followed by CancelArchiving or a second StartArchiving call.
Imports System.IO
Imports System.IO.Compression
Imports System.ComponentModel
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports EclipseBrowserWPF.EclipseBrowser.Globals
Imports EclipseBrowserWPF.EclipseBrowser

Friend Class ArchiveViewModel
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Used only for its Dispatcher in SetMsg, so it must be set before any status message is
    ''' shown.
    ''' </summary>
    Private MyWindow As ArchiveWindow = Nothing

    Private MyArchivingThread As Thread
    ''' <summary>
    ''' True while a zip or zip-restore thread is running. Clearing it from another thread makes
    ''' AddToArchive or RestoreThread stop at its next per-file check.
    ''' </summary>
    Private MyIsArchiving As Boolean = False

    ''' <summary>
    ''' Ticks every 100 ms (set in the constructor) while enabled, only to re-announce the two
    ''' counters. EndGUIUpdates turns it off.
    ''' </summary>
    Private MyUpdateGUITimer As New System.Timers.Timer

    Private MyNode As EclipseBrowser.EclipseNodeViewModel

    ''' <summary>
    ''' Written by the worker threads and read through the read-only properties below. CountFiles
    ''' adds to MyFileCount by reference instead of assigning it.
    ''' </summary>
    Private MyFileCount As Integer = 0
    Private MyProcessedFileCount As Integer = 0

    Public Property DestinationFilename As String

    ''' <summary>
    ''' Holds success text as well as error text. ErrorColour tells them apart: green for success,
    ''' dark red for failure.
    ''' </summary>
    Public Property ErrorMessage As String = ""

    Public Property ErrorColour As New SolidColorBrush(Color.FromRgb(0, 128, 0))

    ''' <summary>
    ''' Together with BackupIsTrueArchiveIsFalse, this picks one of four modes: create backup,
    ''' create archive, restore backup, restore archive.
    ''' </summary>
    Public Property CreateIsTrueRestoreIsFalse As Boolean = True
    Public Property BackupIsTrueArchiveIsFalse As Boolean = True

    Private Function GetBackupArchiveString() As String
        If BackupIsTrueArchiveIsFalse Then Return "Backup" Else Return "Archive"
    End Function

    ''' <summary>
    ''' Chooses between folder mode, which takes the whole tree and stores it under the node's name,
    ''' and item mode, which takes only the files matching Name.* in the node's path.
    ''' </summary>
    Public ReadOnly Property IsFolderNode As Boolean
        Get
            Return MyNode.IsFolder
        End Get
    End Property

    ''' <summary>
    ''' Gates the subject-file and email options, which read as False for any node that isn't a
    ''' trial.
    ''' </summary>
    Public ReadOnly Property IsTrial As Boolean
        Get
            Return (MyNode.NodeType.Stereotype = ST_Trial)
        End Get
    End Property

    Public ReadOnly Property WindowTitle As String
        Get
            Return If(CreateIsTrueRestoreIsFalse, "Create ", "Restore ") & GetBackupArchiveString()
        End Get
    End Property

    Public ReadOnly Property PathTitle As String
        Get
            Return GetBackupArchiveString() & " Path:"
        End Get
    End Property

    Public ReadOnly Property FileCount As Integer
        Get
            Return MyFileCount
        End Get
    End Property
    Public ReadOnly Property ProcessedFileCount As Integer
        Get
            Return MyProcessedFileCount
        End Get
    End Property

    ''' <summary>
    ''' Each read returns a new command object.
    ''' </summary>
    Public ReadOnly Property StartCommand As StartArchivingCommand
        Get
            Return New StartArchivingCommand
        End Get
    End Property
    Public ReadOnly Property BrowseCommand As BrowseCommand
        Get
            Return New BrowseCommand
        End Get
    End Property
    Public ReadOnly Property ViewCommand As ViewCommand
        Get
            Return New ViewCommand
        End Get
    End Property

    Public ReadOnly Property SourceFolder As String
        Get
            Return MyNode.NodePath
        End Get
    End Property

    Public ReadOnly Property OutputFolder As String
        Get
            ' For a folder node, the folder itself is the content, so its parent is returned. For
            ' an item, the item's own path is returned.
            Return If(IsFolderNode, MyNode.Parent.NodePath, MyNode.NodePath)
        End Get
    End Property

    ''' <summary>
    ''' Backup and archive keep separate folders in settings. Each assignment is saved at once and
    ''' announced. Changing BackupIsTrueArchiveIsFalse alters what this returns without raising any
    ''' change.
    ''' </summary>
    Public Property DestinationFolder As String
        Get
            Return If(BackupIsTrueArchiveIsFalse, My.Settings.BackupDestinationFolder, My.Settings.ArchiveDestinationFolder)
        End Get
        Set(ByVal value As String)
            If BackupIsTrueArchiveIsFalse Then
                My.Settings.BackupDestinationFolder = value
            Else
                My.Settings.ArchiveDestinationFolder = value
            End If
            My.Settings.Save()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DestinationFolder"))
        End Set
    End Property

    ''' <summary>
    ''' When this is False in archive mode, StartArchiving moves the folder instead of zipping it.
    ''' Backups are zipped regardless of this value.
    ''' </summary>
    Public Property Compress As Boolean
        Get
            Return My.Settings.Compress
        End Get
        Set(value As Boolean)
            My.Settings.Compress = value
            My.Settings.Save()
        End Set
    End Property

    Public Property ExcludeMovies As Boolean
        Get
            ' In archive mode this reads as False even when the stored setting is True, so
            ' archives keep movie files. The setter stores the value in every mode.
            Return If(BackupIsTrueArchiveIsFalse, My.Settings.ExcludeMovies, False)
        End Get
        Set(value As Boolean)
            My.Settings.ExcludeMovies = value
            My.Settings.Save()
        End Set
    End Property

    Public Property IncludeSubjectFiles As Boolean
        Get
            Return If(IsTrial, My.Settings.IncludeSubject, False)
        End Get
        Set(value As Boolean)
            My.Settings.IncludeSubject = value
            My.Settings.Save()
        End Set
    End Property

    Public Property SendToEmail As Boolean
        Get
            Return If(IsTrial, My.Settings.CopyToEmail, False)
        End Get
        Set(value As Boolean)
            My.Settings.CopyToEmail = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' Counts files with the same rules AddToArchive uses to pick files. An empty filter recurses
    ''' into every subfolder, while a filter counts only matches in currentFolder. Example: filter
    ''' "Scan1.*" matching Scan1.txt, Scan1.avi and Scan1.BACKUPS adds 3, then subtracts the 1 match
    ''' for "Scan1.BACKUPS", giving 2.
    ''' </summary>
    Private Sub CountFiles(ByVal currentFolder As String, filter As String, ByRef fileCount As Integer)
        If String.IsNullOrEmpty(filter) Then
            For Each subfolder As String In Directory.GetDirectories(currentFolder)
                CountFiles(subfolder, filter, fileCount)
            Next
        End If
        If String.IsNullOrEmpty(filter) Then
            fileCount += Directory.GetFiles(currentFolder).Length
        Else
            fileCount += Directory.GetFiles(currentFolder, filter).Length
        End If
        ' .BACKUPS files are taken out of the total because AddToArchive never counts them as
        ' processed. With a filter, only the item's own Name.BACKUPS is among the counted files.
        fileCount -= Directory.GetFiles(currentFolder, If(String.IsNullOrEmpty(filter), "*.BACKUPS", Path.ChangeExtension(filter, ".BACKUPS"))).Length
    End Sub

    ''' <summary>
    ''' The count runs on its own thread while the timer shows the number growing. The count thread
    ''' stops the timer when it finishes.
    ''' </summary>
    Public Sub StartCountingFiles()
        Dim MyCountFilesThread As New Thread(AddressOf CountFilesThread)
        MyCountFilesThread.Start()
        MyUpdateGUITimer.Enabled = True
    End Sub

    Private Sub GUITimerElapsed()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProcessedFileCount"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileCount"))
    End Sub

    ''' <summary>
    ''' The timer is stopped first, then a last notification is sent so the final values show even
    ''' if no tick came after the last change.
    ''' </summary>
    Private Sub EndGUIUpdates()
        MyUpdateGUITimer.Enabled = False
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProcessedFileCount"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileCount"))
    End Sub

    ''' <summary>
    ''' In create mode this counts the source. In restore mode it counts files in a restore folder,
    ''' or entries in a restore zip. If the zip can't be opened, the inner catch leaves the count
    ''' unchanged and no message is set.
    ''' </summary>
    Private Sub CountFilesThread()
        ' A folder that can't be read or no longer exists ends the count with its message, as an
        ' exception on this thread would end the program.
        Try
            If CreateIsTrueRestoreIsFalse Then
                ' The same filter choice as ArchiveThread, so FileCount matches what AddToArchive
                ' will visit.
                CountFiles(MyNode.NodePath, If(IsFolderNode, "", MyNode.Name & ".*"), MyFileCount)
            Else
                Dim destinationPath As String = Path.Combine(DestinationFolder, DestinationFilename)
                If Directory.Exists(destinationPath) Then
                    CountFiles(destinationPath, "", MyFileCount)
                ElseIf File.Exists(destinationPath) Then
                    Try
                        Using za As ZipArchive = ZipFile.Open(destinationPath, ZipArchiveMode.Read)
                            MyFileCount = za.Entries.Count
                        End Using
                    Catch ex As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            SetErrorMessage(ex.Message)
        End Try
        EndGUIUpdates()
    End Sub

    ''' <summary>
    ''' Walks depth first, handling subfolders before files. relativePath is the entry-name prefix:
    ''' the node's name in folder mode, or empty in item mode, which gives entries like
    ''' "Scan\sub\a.txt" and "a.txt" respectively. The walk returns as soon as MyIsArchiving is
    ''' cleared.
    ''' </summary>
    Private Sub AddToArchive(ByVal currentFolder As String, filter As String, ByVal relativePath As String, ByVal za As ZipArchive)
        Dim sourcePathLength As Integer = SourceFolder.Length
        If String.IsNullOrEmpty(filter) Then
            For Each subfolder As String In Directory.GetDirectories(currentFolder)
                If Not MyIsArchiving Then Exit Sub
                AddToArchive(subfolder, "", Path.Combine(relativePath, Path.GetFileName(subfolder)), za)
            Next
        End If
        For Each filename As String In If(String.IsNullOrEmpty(filter), Directory.GetFiles(currentFolder), Directory.GetFiles(currentFolder, filter))
            If Not MyIsArchiving Then Exit Sub
            ' When the destination lies inside the source, the zip being written would be listed
            ' too. Skipping that exact path stops it from being added to itself. The comparison is
            ' by exact string.
            If filename <> Path.Combine(DestinationFolder, DestinationFilename & FILETYPE_ZIP) AndAlso Path.GetExtension(filename).ToUpper <> ".BACKUPS" Then
                MyProcessedFileCount += 1
                ' Movies skipped here were already counted as processed on the line above, so
                ' progress can still reach FileCount. Extensions are lower-cased before being
                ' compared with the movie type constants.
                If Not ExcludeMovies OrElse Not (Path.GetExtension(filename).ToLower = FILETYPE_AVI Or Path.GetExtension(filename).ToLower = FILETYPE_MPG Or Path.GetExtension(filename).ToLower = FILETYPE_MPEG) Then
                    ZipFileExtensions.CreateEntryFromFile(za, filename, Path.Combine(relativePath, Path.GetFileName(filename)))
                End If
            End If
        Next
        ' Subject files are added once, under the top relative path. They are counted in neither
        ' FileCount nor ProcessedFileCount, so progress can end below the real number of entries.
        If IncludeSubjectFiles AndAlso currentFolder = SourceFolder Then
            For Each SubjectFile In MyNode.AssociatedNodes
                If SubjectFile.NodeType.Stereotype = ST_Subject Then
                    For Each fg In SubjectFile.AssociatedFiles
                        For Each fn In fg.Filenames
                            ZipFileExtensions.CreateEntryFromFile(za, Path.Combine(fg.ParentNode.NodePath, fn.Filename), Path.Combine(relativePath, fn.Filename))
                        Next
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes DestinationFolder\DestinationFilename plus the zip extension. ZipArchiveMode.Create
    ''' opens the file as new, so an existing file of that name makes Open throw before
    ''' removeZipOnFailure is set, and that file is left alone.
    ''' </summary>
    Private Sub ArchiveThread()
        Dim destinationPath As String = Path.Combine(DestinationFolder, DestinationFilename & FILETYPE_ZIP)
        ' Set once this run has created the zip, and cleared when the source folder's deletion
        ' starts: a failure removes only a zip of this run that is not the only copy.
        Dim removeZipOnFailure As Boolean = False
        Try
            SetSuccessMessage(If(BackupIsTrueArchiveIsFalse, "Backup", "Archive") & " started...")
            MyProcessedFileCount = 0
            ' Disposing the archive finishes writing it. The cancel check is placed after this
            ' block, so the zip is closed before the catch can delete it.
            Using za As ZipArchive = ZipFile.Open(destinationPath, ZipArchiveMode.Create)
                removeZipOnFailure = True
                AddToArchive(SourceFolder, If(IsFolderNode, "", MyNode.Name & ".*"), If(IsFolderNode, MyNode.Name, ""), za)
            End Using
            If Not MyIsArchiving Then
                ' Cancellation is thrown so that it goes through the same cleanup and "Failed"
                ' message as any other error.
                Throw New OperationCanceledException()
            End If
            MyIsArchiving = False
            EndGUIUpdates()
            If BackupIsTrueArchiveIsFalse Then
                ' Records the new zip on the node. This happens only for backups, because archives
                ' instead replace the folder with a placeholder node.
                MyNode.AddBackupReference(destinationPath)
                If SendToEmail Then
                    Try
                        ' If building the mail item fails, the user sees a message box, but the
                        ' backup is still reported complete.
                        Dim ol As New Microsoft.Office.Interop.Outlook.Application
                        Dim omi As Microsoft.Office.Interop.Outlook.MailItem = CType(ol.Application.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olMailItem), Microsoft.Office.Interop.Outlook.MailItem)
                        omi.Attachments.Add(destinationPath, , , )
                        omi.Display()
                    Catch ex As Exception
                        System.Windows.Forms.MessageBox.Show("Failed to generate Email. Is Microsoft Office 2013 or later installed?", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    End Try
                End If
            Else
                removeZipOnFailure = False
                ' CreateArchivedNode runs only after the permanent deletion has succeeded, so the
                ' placeholder is never made while the source folder still exists.
                My.Computer.FileSystem.DeleteDirectory(SourceFolder, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                CreateArchivedNode(destinationPath)
            End If
            SetSuccessMessage(If(BackupIsTrueArchiveIsFalse, "Backup", "Archive") & " Complete!")
        Catch ex As Exception
            MyIsArchiving = False
            EndGUIUpdates()
            ' A failure, including cancellation, removes the zip this run wrote, unless the source
            ' folder's deletion had begun.
            If removeZipOnFailure AndAlso File.Exists(destinationPath) Then File.Delete(destinationPath)
            SetErrorMessage(If(BackupIsTrueArchiveIsFalse, "Backup", "Archive") & " Failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Without both a folder and a file name, the thread clears the flag and exits silently. The
    ''' parent reload at the end also doesn't happen in that case.
    ''' </summary>
    Private Sub RestoreThread()
        If String.IsNullOrEmpty(DestinationFolder) OrElse String.IsNullOrEmpty(DestinationFilename) Then
            MyIsArchiving = False
            Exit Sub
        End If
        Dim sourcePath As String = Path.Combine(DestinationFolder, DestinationFilename)
        ' An archived placeholder sits where the original folder was, so extraction starts at its
        ' own path. A folder node extracts into its parent, where the entries' leading folder name
        ' recreates it.
        Dim destinationPath As String = If(MyNode.NodeType.Stereotype = ST_Archived, MyNode.NodePath, If(IsFolderNode, MyNode.Parent.NodePath, MyNode.NodePath))
        Dim RootPath As String = Nothing
        Try
            SetSuccessMessage("Restore Started...")
            MyProcessedFileCount = 0
            If Not Directory.Exists(destinationPath) Then
                Directory.CreateDirectory(destinationPath)
            End If
            Using za As ZipArchive = ZipFile.Open(sourcePath, ZipArchiveMode.Read)
                ' A first entry with no directory part marks a flat zip. For a folder node, such a
                ' zip is extracted into Parent\Name so the content still lands inside the folder.
                ' An empty zip makes First throw, which ends the restore as a failure.
                If IsFolderNode AndAlso String.IsNullOrEmpty(Path.GetDirectoryName(za.Entries.First.FullName)) Then
                    destinationPath = Path.Combine(destinationPath, MyNode.Name)
                    If Not Directory.Exists(destinationPath) Then Directory.CreateDirectory(destinationPath)
                End If
                For Each za_entry As ZipArchiveEntry In za.Entries
                    ' The first entry's name is kept so the catch can work out which top-level
                    ' folder the extraction created.
                    If RootPath Is Nothing Then RootPath = za_entry.FullName
                    Dim destinationFilename As String = GetEntryPath(destinationPath, za_entry.FullName)
                    If Not Directory.Exists(Path.GetDirectoryName(destinationFilename)) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(destinationFilename))
                    End If
                    ' Existing files are overwritten. GetEntryPath has already refused any entry
                    ' that resolves outside destinationPath.
                    za_entry.ExtractToFile(destinationFilename, True)
                    MyProcessedFileCount += 1
                    ' The check runs after each extraction, so a cancelled restore keeps the entry
                    ' it just wrote until the catch cleans up.
                    If Not MyIsArchiving Then
                        Throw New OperationCanceledException()
                    End If
                Next
            End Using
            MyIsArchiving = False
            EndGUIUpdates()
            ' After a successful restore of an archived placeholder, its metadata file is deleted
            ' and the user may delete the zip. A failed zip deletion is ignored.
            If MyNode.NodeType.Stereotype = ST_Archived Then
                My.Computer.FileSystem.DeleteFile(MyNode.MetaDataFilePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                If System.Windows.Forms.MessageBox.Show("Archive restored. Would you like to delete the zip file?", "Delete zip?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                    Try
                        My.Computer.FileSystem.DeleteFile(sourcePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                    Catch ex As Exception
                    End Try
                End If
            End If
            SetSuccessMessage("Restore Complete!")
        Catch ex As Exception
            ' Partial output is undone only for archived placeholders. For a flat zip, every file
            ' named in the zip is deleted from destinationPath. Otherwise the whole top-level
            ' folder of the first entry is removed. Errors during cleanup are swallowed so the
            ' original failure message is shown.
            If MyNode.NodeType.Stereotype = ST_Archived Then
                Try
                    Dim destinationFolder As String = Path.GetDirectoryName(RootPath)
                    If String.IsNullOrEmpty(destinationFolder) Then
                        Using za As ZipArchive = ZipFile.Open(sourcePath, ZipArchiveMode.Read)
                            For Each za_entry As ZipArchiveEntry In za.Entries
                                Dim destinationFilename As String = GetEntryPath(destinationPath, za_entry.FullName)
                                If File.Exists(destinationFilename) Then
                                    My.Computer.FileSystem.DeleteFile(destinationFilename, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                                End If
                            Next
                        End Using
                    Else
                        ' Climbs to the first path component. Example: "Scan\sub\a.txt" gives
                        ' "Scan\sub", then "Scan", then "", leaving RootPath = "Scan".
                        Do While Not String.IsNullOrEmpty(destinationFolder)
                            RootPath = destinationFolder
                            destinationFolder = Path.GetDirectoryName(RootPath)
                        Loop
                        Dim rootdir As String = GetEntryPath(destinationPath, RootPath)
                        If Directory.Exists(rootdir) Then
                            My.Computer.FileSystem.DeleteDirectory(rootdir, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                        End If
                    End If
                Catch ex2 As Exception
                End Try
            End If
            MyIsArchiving = False
            EndGUIUpdates()
            SetErrorMessage("Restore Failed: " & ex.Message)
        End Try
        ' Runs after both success and failure, so the tree reflects whatever is now on disk.
        MyNode.Parent.InvokeReloadChildren(True)
    End Sub

    ''' <summary>
    ''' Resolves an entry name against the base folder and throws InvalidDataException if the result
    ''' falls outside it. Example: base C:\Out with entry "..\x.txt" resolves to C:\x.txt, which
    ''' lacks the prefix "C:\Out\", so it throws. The separator appended first stops C:\OutX from
    ''' passing the check.
    ''' </summary>
    Private Shared Function GetEntryPath(ByVal baseFolder As String, ByVal entryName As String) As String
        Dim fullBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        If Not fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then fullBase &= Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(Path.Combine(fullBase, entryName))
        If Not fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Entry is outside the target folder: " & entryName)
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Adds a sibling node of the archived type with the source's name. PATH stores where the
    ''' content now lives, and TYPE stores the original stereotype. An ID of 0 or less leaves the
    ''' node without metadata and reports no error.
    ''' </summary>
    Private Sub CreateArchivedNode(destinationPath As String)
        Dim targetNode As EclipseNodeTreeViewModel = MyNode.Parent
        Dim CreatedNodeID As Integer = targetNode.CreateChild(NodeAndFileTypes.EclipseNodeTypes.Find(Function(item As EclipseNodeType) item.Stereotype = ST_Archived), MyNode.Name)
        If CreatedNodeID > 0 Then
            With targetNode.EclipseNode(CreatedNodeID)
                .MetaDataValue("", "PATH") = destinationPath
                .MetaDataValue("", "TYPE") = MyNode.NodeType.Stereotype
            End With
        End If
    End Sub

    Private Sub SetErrorMessage(ByVal msg As String)
        SetMsg(msg, Color.FromRgb(128, 0, 0))
    End Sub

    Private Sub SetSuccessMessage(ByVal msg As String)
        SetMsg(msg, Color.FromRgb(0, 128, 0))
    End Sub

    ''' <summary>
    ''' Worker threads wait on Invoke until the UI thread has applied the change. The empty property
    ''' name tells bindings that every property may have changed.
    ''' </summary>
    Private Sub SetMsg(ByVal msg As String, ByVal c As Color)
        If Not MyWindow.Dispatcher.CheckAccess Then
            MyWindow.Dispatcher.Invoke(Sub() SetMsg(msg, c))
        Else
            ErrorMessage = msg
            ErrorColour = New SolidColorBrush(c)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(""))
        End If
    End Sub

    ''' <summary>
    ''' Each mode has its own route. Zip creation and zip restore run on a thread, and a second call
    ''' while one is running cancels it instead of starting another. Folder moves, folder copies and
    ''' folder restores run on the calling thread with the file system's own dialogs.
    ''' </summary>
    Public Sub StartArchiving()
        If CreateIsTrueRestoreIsFalse Then
            If Compress OrElse BackupIsTrueArchiveIsFalse Then
                If Not MyIsArchiving Then
                    ' The flag is set before the thread starts, so a second press or a cancel
                    ' right away stops this job.
                    MyIsArchiving = True
                    MyArchivingThread = New Thread(AddressOf ArchiveThread)
                    MyArchivingThread.Start()
                    MyUpdateGUITimer.Enabled = True
                Else
                    MyIsArchiving = False
                End If
            Else
                ' Reached only in archive mode with compression off, where the folder is moved.
                ' Cancelling a system dialog throws, which lands in the catch below.
                Try
                    SetSuccessMessage(If(BackupIsTrueArchiveIsFalse, "Backup", "Archive") & " started...")

                    Dim destinationPath As String = Path.Combine(DestinationFolder, DestinationFilename)
                    If Not BackupIsTrueArchiveIsFalse Then
                        My.Computer.FileSystem.MoveDirectory(SourceFolder, destinationPath, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                        CreateArchivedNode(destinationPath)
                    Else
                        My.Computer.FileSystem.CopyDirectory(SourceFolder, destinationPath, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                    End If
                Catch ex As Exception
                    SetErrorMessage(ex.Message)
                    Exit Sub
                End Try
                ' No per-file counting happens on this route, so progress is set straight to the
                ' full count.
                MyProcessedFileCount = FileCount
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProcessedFileCount"))
                SetSuccessMessage(If(BackupIsTrueArchiveIsFalse, "Backup", "Archive") & " Complete!")
            End If
        Else
            ' The restore source is looked up as a folder first, then as a zip. If neither exists,
            ' the call does nothing and shows no message.
            Dim destinationPath As String = Path.Combine(DestinationFolder, DestinationFilename)
            If Directory.Exists(destinationPath) Then
                SetSuccessMessage("Restore Started...")
                Try
                    Dim archiveFolder As String = Path.Combine(MyNode.Parent.NodePath, MyNode.Name)
                    If Not Directory.Exists(archiveFolder) Then
                        My.Computer.FileSystem.CreateDirectory(archiveFolder)
                    End If
                    My.Computer.FileSystem.CopyDirectory(destinationPath, archiveFolder, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                    ' As for a zip, only an archived placeholder's metadata file is removed.
                    If MyNode.NodeType.Stereotype = ST_Archived Then My.Computer.FileSystem.DeleteFile(MyNode.MetaDataFilePath)
                    ' Only archives offer to delete their source folder. Backup folders are always
                    ' kept, and a failed deletion is ignored.
                    If Not BackupIsTrueArchiveIsFalse AndAlso System.Windows.Forms.MessageBox.Show("Archive restored. Would you like to delete the archive folder?", "Delete folder?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                        Try
                            Directory.Delete(destinationPath, True)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                    SetErrorMessage(ex.Message)
                    Exit Sub
                End Try
                MyProcessedFileCount = FileCount
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProcessedFileCount"))
                MyNode.Parent.ReloadChildren(True)
                SetSuccessMessage("Restore Complete!")
            ElseIf File.Exists(destinationPath) Then
                Try
                    If Not MyIsArchiving Then
                        MyIsArchiving = True
                        MyArchivingThread = New Thread(AddressOf RestoreThread)
                        MyArchivingThread.Start()
                        MyUpdateGUITimer.Enabled = True
                    Else
                        MyIsArchiving = False
                    End If
                Catch ex As Exception
                    SetErrorMessage(ex.Message)
                    Exit Sub
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only clears the flag. Worker threads notice it at their next file, while the move and copy
    ''' routes in StartArchiving never check it.
    ''' </summary>
    Public Sub CancelArchiving()
        MyIsArchiving = False
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The timer is configured before anything starts it. In create mode, the file name defaults to
    ''' the formatted current date followed by the node name.
    ''' </summary>
    Public Sub New(ByVal sourceNode As EclipseNodeViewModel, ByVal bCreateIsTrueRestoreIsFalse As Boolean, parentWindow As ArchiveWindow)
        MyWindow = parentWindow
        CreateIsTrueRestoreIsFalse = bCreateIsTrueRestoreIsFalse
        MyUpdateGUITimer.Interval = 100
        MyUpdateGUITimer.AutoReset = True
        AddHandler MyUpdateGUITimer.Elapsed, AddressOf GUITimerElapsed
        MyNode = sourceNode
        If bCreateIsTrueRestoreIsFalse Then
            ' BackupIsTrueArchiveIsFalse is still at its initial True here, so this reads and, if
            ' empty, saves the backup folder setting as the node's parent.
            If String.IsNullOrEmpty(DestinationFolder) Then
                DestinationFolder = MyNode.Parent.NodePath
            End If
            DestinationFilename = DateToString(Date.Now) & " " & sourceNode.Name
        End If
    End Sub

End Class
