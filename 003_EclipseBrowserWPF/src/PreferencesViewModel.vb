' Loads, merges and saves the browser's shared preferences: the list of registered Eclipse
' databases, with startup choice, current folder and tag mappings, kept in one XML file, and the
' set of column types, kept in a second XML file. The constructor reads the database file, then
' InitializeColumnsFromFile merges the built-in default column types with the saved ones and
' imports columns from older .EclipsePreferences files. MyRegisteredDBXE and MyColumnTypesXE are
' the in-memory copies of the two files, while MyDBs and MyColumns are the view-model lists bound
' to the UI. Save rebuilds both XML elements from those lists and writes both files, and many
' setters call it straight away.
Imports System.IO
Imports System.Xml.Linq
Imports System.ComponentModel
Imports System.Linq
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports EclipseBrowserWPF.EclipseBrowser
Imports System.Collections.Generic


Friend Class PreferencesViewModel
    Implements System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Database that should open at startup; Nothing means the last-used database is opened instead
    ''' (see StartWithLastUsedEclipseDatabase).
    ''' </summary>
    Private MyStartDB As EclipseDBViewModel = Nothing
    ''' <summary>
    ''' Database whose folder is the longest prefix of CurrentFolder, picked in the CurrentFolder
    ''' setter.
    ''' </summary>
    Private MyCurrentDB As EclipseDBViewModel = Nothing
    Private MyDBs As New ObservableCollection(Of EclipseDBViewModel)
    Private MyColumns As New ObservableCollection(Of EclipseColumnViewModel)
    Private MyCurrentSelection As ColumnsPreferenceViewModel = Nothing
    ''' <summary>
    ''' Root element of the registered-databases file; it is rewritten by Save, TagMapping and
    ''' CurrentFolder.
    ''' </summary>
    Private MyRegisteredDBXE As XElement
    ''' <summary>
    ''' Root of the column-types file; Save replaces all of its children with the contents of
    ''' MyColumns.
    ''' </summary>
    Private MyColumnTypesXE As XElement
    Private MyRegisteredEclipseDatabasesFilename As String = Path.Combine(Globals.GetPublicDocumentsFolder(True), RegisteredEclipseDatabasesFilename)
    Private MyColumnTypesFilename As String = Path.Combine(EclipseBrowser.Globals.GetPublicDocumentsFolder(True), EclipseBrowser.Globals.EclipseColumnTypesFilename)
    Private Const EnterLabelDefaultString As String = "ENTER LABEL"
    Private Const EnterHeaderTextDefaultString As String = "ENTER HEADER TEXT"

  ''' <summary>
  ''' Imports the Column elements of every .EclipsePreferences file in the public documents folder
  ''' into MyColumnTypesXE, but only for columns not yet marked Transferred and whose TYPE matches
  ''' no existing ColumnType Type. Must run after MyColumnTypesXE is built; any error skips the rest
  ''' of that file and the loop moves to the next one.
  ''' </summary>
  Private Sub InsertColumnsFromPreviousVersions()
    Dim PrefsFilenames() As String = Directory.GetFiles(Path.Combine(EclipseBrowser.Globals.GetPublicDocumentsFolder(True)), "*.EclipsePreferences")
    For Each PrefsFilename As String In PrefsFilenames
      Try
        Dim doc As XDocument = XDocument.Load(PrefsFilename)
        Dim RootXE As XElement = doc.Root
        ' Counts force-plate columns within one file only, so the first becomes FP1, the second
        ' FP2, and so on, restarting at FP1 for each file.
        Dim FPCount As Integer = 0
        For Each OriginalColumnXE As XElement In RootXE.Elements("Column")
          Dim C As XElement = OriginalColumnXE
          If Not EclipseBrowser.Globals.GetBoolean(C.@Transferred, False) Then
            Dim Candidates = From p In MyColumnTypesXE.Descendants("ColumnType") Where p.@Type = C.@TYPE
            If Candidates.Count = 0 Then
              ' The flag is written and the file saved before the conversion, so the column is
              ' never considered again on later runs, even if the import below adds nothing.
              C.@Transferred = CStr(True)
              RootXE.Save(PrefsFilename)
              Dim Transferring As Boolean = False
              Dim Key As String = ""
              Dim Description As String = ""
              ' Only the listed old types get a Key; any other TYPE leaves Key empty and the
              ' column is just marked Transferred.
              Select Case C.@TYPE
                Case "Type"
                  Key = "TYPE"
                  Description = "Trial type"
                Case "ForcePlate"
                  Transferring = True
                  FPCount += 1
                  Key = "FP" & FPCount.ToString
                Case "Classification"
                  Key = "STAGES"
                  Description = "Classification of trial"
                Case "Gender"
                  Key = "GENDER"
                  Description = "Gender of subject"
                Case "Side"
                  Key = "SIDE"
                  Description = "Affected side"
                Case "Diagnosis"
                  Key = "DIAGNOSIS"
                  Description = "Patient's diagnosis"
                Case "Injury"
                  Key = "INJURY"
                  Description = "Patient's injury"
                Case "Activity"
                  Key = "ACTIVITY"
                  Description = "The activity relevant for the experiment"
                Case "Pathology"
                  Key = "PATHOLOGY"
                  Description = "The patient's pathology"
              End Select
              If Key <> "" Then
                ' LabelExists becomes True when a column with the same Key already carries this old
                ' NAME as its Label, which prevents adding a duplicate.
                Dim LabelExists As Boolean = False
                Dim Candidates2 = From p In MyColumnTypesXE.Descendants("ColumnType") Where p.@Key = Key
                If Candidates2.Count > 0 Then
                  For Each pp As XElement In Candidates2
                    If pp.@Label = C.@NAME Then
                      LabelExists = True
                    End If
                  Next
                End If
                If Not LabelExists Then
                  ' New columns default to free-text metadata; the branches below turn force
                  ' plates into buttons and columns with stored values into lists.
                  Dim NewColumnXE As New XElement(<ColumnType Width=<%= C.@WIDTH %> Label=<%= C.@NAME %> Description=<%= Description %> Key=<%= Key %> Type="Metadata Free"></ColumnType>)
                  If Transferring Then
                    NewColumnXE.@Type = "Metadata Button"
                    ' Force-plate columns copy the child elements of the default FP1 column type,
                    ' whichever FP number they were given.
                    Dim Defaults = From p In XMLDefaults.EclipseColumnDefaultTypes.Descendants("ColumnType") Where p.@Key = "FP1"
                    For Each m In Defaults(0).Elements
                      NewColumnXE.Add(m)
                    Next
                  ElseIf C.Elements("ColumnValue").Count > 0 Then
                    NewColumnXE.@Type = "Metadata List"
                    For Each v As XElement In C.Elements("ColumnValue")
                      ' Every imported list value gets a transparent colour, written as "A R G B";
                      ' for Transparent that is 0 alpha.
                      Dim Clr As System.Drawing.Color = System.Drawing.Color.Transparent
                      NewColumnXE.Add(New XElement(<MetaDataValue Value=<%= If(v.@VALUE, "") %> Colour=<%= Clr.A.ToString & " " & Clr.R.ToString & " " & Clr.G.ToString & " " & Clr.B.ToString %>></MetaDataValue>))
                    Next
                  End If
                  MyColumnTypesXE.Add(NewColumnXE)
                End If
              End If
            End If
          End If
        Next
      Catch ex As Exception

      End Try
    Next
  End Sub


    ''' <summary>
    ''' Matches on the Label attribute, not on Key, and searches all ColumnType descendants.
    ''' </summary>
    Public Function HasColumn(ByVal columnIdentifier As String) As Boolean
        Dim Candidates = From p In MyColumnTypesXE.Descendants("ColumnType") Where p.@Label = columnIdentifier
        If Candidates.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A database whose element makes the EclipseDBViewModel constructor throw is skipped without
    ''' notice.
    ''' </summary>
    Public Sub New()
        If File.Exists(MyRegisteredEclipseDatabasesFilename) Then
            MyRegisteredDBXE = XDocument.Load(MyRegisteredEclipseDatabasesFilename).Root
            For Each EclipseDatabaseXE In From p In MyRegisteredDBXE.Descendants("EclipseDatabase")
                Try
                    Dim new_db As New EclipseDBViewModel(EclipseDatabaseXE)
                    MyDBs.Add(new_db)
                    ' The Startup attribute is compared with NameAndPath ignoring case; a match
                    ' also sets CurrentFolder, which picks MyCurrentDB and saves the file.
                    If Not String.IsNullOrEmpty(MyRegisteredDBXE.@Startup) AndAlso new_db.NameAndPath.ToLower = MyRegisteredDBXE.@Startup.ToLower Then
                        MyStartDB = new_db
                        Me.CurrentFolder = new_db.FolderPath
                    End If
                Catch ex As Exception
                End Try
            Next
        Else
            ' With no file on disk an empty root is created; nothing is written until something
            ' saves.
            MyRegisteredDBXE = New XElement("EclipseGlobalSettings", "")
        End If
        ' Columns are loaded last, after the database list.
        InitializeColumnsFromFile()
    End Sub
    ''' <summary>
    ''' Rebuilds MyColumnTypesXE and MyColumns from the column-types file, merged with the defaults,
    ''' and writes the merged result back to disk. Called by the constructor and by Reload.
    ''' </summary>
    Public Sub InitializeColumnsFromFile()
        MyColumns.Clear()
        MyColumnTypesXE = New XElement("ColumnTypes", "")
        Try
            If File.Exists(MyColumnTypesFilename) Then
                Dim x As XElement = XDocument.Load(MyColumnTypesFilename).Root
                ' Each default is replaced by the saved type with the same Label when exactly one
                ' such type exists; with zero or several, the default is kept. Defaults therefore
                ' come first, in default order.
                For Each c As XElement In XMLDefaults.EclipseColumnDefaultTypes.Elements
                    Dim Candidates = From p In x.Elements Where p.@Label = c.@Label
                    If Candidates.Count = 1 Then
                        ' The element still belongs to x, so Add places a copy; Remove then takes
                        ' the original out of x so the next loop does not add it a second time.
                        MyColumnTypesXE.Add(Candidates(0))
                        Candidates(0).Remove()
                    Else
                        MyColumnTypesXE.Add(c)
                    End If
                Next
                ' What is left in x are saved types with no matching default Label, appended after
                ' the defaults.
                For Each c In x.Elements
                    MyColumnTypesXE.Add(c)
                Next
            Else
                ' Here MyColumnTypesXE is the defaults element itself, not a copy, so later
                ' additions go into that same object.
                MyColumnTypesXE = XMLDefaults.EclipseColumnDefaultTypes
            End If
        Catch ex As Exception
            MyColumnTypesXE = XMLDefaults.EclipseColumnDefaultTypes
        End Try


        ' Column types include "Metadata List" and "Metadata Button", and the Columns in the preferences files carry 'Transferred' flags.
        ' Here we read all the other .EclipsePreferences files (i.e. saved by previous versions of the software)
        ' and add any Column elements that haven't been transferred to the common set of column types, if appropriate
        InsertColumnsFromPreviousVersions()
        ' Saved before building MyColumns so the imported columns are already on disk.
        MyColumnTypesXE.Save(MyColumnTypesFilename)
        ' A ColumnType whose view model cannot be built is left out of MyColumns.
        For Each ColumnTypeXE As XElement In From p In MyColumnTypesXE.Descendants("ColumnType")
            Try
                MyColumns.Add(New EclipseColumnViewModel(ColumnTypeXE))
            Catch ex As Exception

            End Try
        Next

    End Sub

  Public ReadOnly Property CurrentlyDefinedColumns As ObservableCollection(Of EclipseColumnViewModel)
    Get
      Return MyColumns
    End Get
  End Property


  ''' <summary>
  ''' Returns the first column whose MetaDataKey equals the key exactly, or Nothing if there is
  ''' none.
  ''' </summary>
  Public Function GetColumnCorrespondingToMetaDataKey(ByVal metaDataKey As String) As EclipseColumnViewModel
    For Each column In MyColumns
      If column.MetaDataKey = metaDataKey Then
        Return column
      End If
    Next
    Return Nothing

  End Function


  ''' <summary>
  ''' Setting the selection saves both files before notifying the view.
  ''' </summary>
  Public Property CurrentlySelectedInList As EclipseDBViewModel
        Set(value As EclipseDBViewModel)
            MyCurrentListSelection = value
            Save()
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CurrentlySelectedInList"))
        End Set
        Get
            Return MyCurrentListSelection
        End Get
    End Property

    Private MyCurrentListSelection As EclipseDBViewModel = Nothing
    ''' <summary>
    ''' Unlike most setters here, this neither saves nor raises PropertyChanged.
    ''' </summary>
    Public Property CurrentDB() As EclipseDBViewModel
        Set(ByVal value As EclipseDBViewModel)
            MyCurrentDB = value
        End Set
        Get
            Return MyCurrentDB
        End Get
    End Property
    ''' <summary>
    ''' Reads or writes the Value of the first TagMapping element with this Key anywhere under the
    ''' registered-databases root.
    ''' </summary>
    Public Property TagMapping(ByVal key As String) As String
        Get
            Try
                Dim TagMappings = From p In MyRegisteredDBXE.Descendants("TagMapping") Where p.@Key = key
                If TagMappings.Count > 0 Then
                    Return TagMappings(0).@Value
                Else
                    ' An unknown key gives Nothing; key itself is returned only when the lookup
                    ' throws.
                    Return Nothing
                End If
            Catch ex As Exception

            End Try
            Return key
        End Get
        Set(ByVal value As String)
            Try
                Dim TagMappings = From p In MyRegisteredDBXE.Descendants("TagMapping") Where p.@Key = key
                If TagMappings.Count > 0 Then
                    TagMappings(0).@Value = value
                Else
                    MyRegisteredDBXE.Add(<TagMapping Key=<%= key %> Value=<%= value %>/>)
                End If
                ' The setter writes the file at once instead of waiting for Save.
                MyRegisteredDBXE.Save(MyRegisteredEclipseDatabasesFilename)
            Catch ex As Exception

            End Try

        End Set
    End Property
    Public ReadOnly Property FusionFile As String
        Get
            Return MyRegisteredDBXE.@FusionFile
        End Get
    End Property

    Public Property CurrentFolder As String
        Get
            Return MyRegisteredDBXE.@CurrentFolder
        End Get
        Set(value As String)
            ' Collects every database whose folder is a case-insensitive prefix of the new folder,
            ' then keeps the longest. E.g. databases at C:\Data and C:\Data\Clinic with value
            ' C:\Data\Clinic\P1: both match and C:\Data\Clinic wins.
            Dim possibles As New List(Of EclipseDBViewModel)
            For Each db In MyDBs
                If value.ToLower.StartsWith(db.FolderPath.ToLower) Then
                    possibles.Add(db)
                End If
            Next
            ' Cleared first so that a folder outside every registered database leaves no current
            ' database.
            MyCurrentDB = Nothing
            If possibles.Count > 0 Then
                MyCurrentDB = possibles(0)
                For i As Integer = 1 To possibles.Count - 1
                    If possibles(i).FolderPath.Length > MyCurrentDB.FolderPath.Length Then
                        MyCurrentDB = possibles(i)
                    End If
                Next
            End If

            If MyCurrentDB IsNot Nothing Then
                MyCurrentDB.LastOpened = Now
            End If
            ' The folder is stored and saved whether or not a database matched.
            MyRegisteredDBXE.@CurrentFolder = value
            MyRegisteredDBXE.Save(MyRegisteredEclipseDatabasesFilename)
        End Set

    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property CurrentSelection() As ColumnsPreferenceViewModel
        Get
            Return MyCurrentSelection
        End Get
        Set(ByVal value As ColumnsPreferenceViewModel)
            MyCurrentSelection = value
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CurrentSelection"))
            ' Customizable is derived from CurrentSelection, so it is announced as well.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Customizable"))
        End Set
    End Property
    Public ReadOnly Property Customizable() As Boolean
        Get
            If CurrentSelection Is Nothing Then
                Return False
            Else
                Return CurrentSelection.Customizable
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each read returns a new command instance; the same holds for the other command properties
    ''' below.
    ''' </summary>
    Public ReadOnly Property SaveCommand() As SaveCommand
        Get
            Return New SaveCommand
        End Get
    End Property
    ''' <summary>
    ''' Removes the first database whose FolderPath equals oldName exactly (case matters), then
    ''' registers the file inside newName named after its last segment. E.g. newName D:\Gait\Clinic
    ''' gives D:\Gait\Clinic\Clinic plus FILETYPE_ENF, added only if that file exists.
    ''' </summary>
    Public Sub RenameDB(ByVal oldName As String, ByVal newName As String)
        For Each x As EclipseDBViewModel In MyDBs
            If x.FolderPath = oldName Then
                RemoveDB(x)
                Exit For
            End If
        Next
        Dim FullName = Path.Combine(newName, Path.GetFileNameWithoutExtension(newName) & Globals.FILETYPE_ENF)
        If File.Exists(FullName) Then
            AddDB(FullName)
        End If

    End Sub
    ''' <summary>
    ''' Builds a database entry stamped with the current time, selects it through the shared
    ''' instance (whose setter also saves) and saves this instance; errors are ignored.
    ''' </summary>
    Public Sub AddDB(ByVal ENFPath As String)
        Try
            Dim new_db As New EclipseDBViewModel(New XElement(<EclipseDatabase PATH=<%= ENFPath %> LASTOPENED=<%= Now.ToString %>/>))
            MyDBs.Add(new_db)
            EclipseBrowser.Globals.SharedPreferencesViewModel.CurrentlySelectedInList = new_db
            Save()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub RemoveDB(ByVal db As EclipseDBViewModel)
        Try
            MyDBs.Remove(db)
            Save()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub SaveColumnLayout()


    End Sub

    Public Sub Reload()
        InitializeColumnsFromFile()
    End Sub
    ''' <summary>
    ''' Writes the whole state: the Startup attribute, one EclipseDatabase element per entry in
    ''' MyDBs and one ColumnType per entry in MyColumns, then both files. Any failure is shown to
    ''' the user in a message box.
    ''' </summary>
    Public Sub Save()
        Try
            If MyStartDB Is Nothing Then
                MyRegisteredDBXE.@Startup = ""
            Else
                MyRegisteredDBXE.@Startup = MyStartDB.NameAndPath
            End If

            Dim DatabaseElements = From p In MyRegisteredDBXE.Descendants("EclipseDatabase")
            ' Each DatabaseElements(i) re-runs the query, and removing from the end keeps the
            ' lower indexes valid.
            For i As Integer = DatabaseElements.Count - 1 To 0 Step -1
                DatabaseElements(i).Remove()
            Next

            ' Each database's element is appended in MyDBs order, after any other children such as
            ' TagMapping.
            For Each db As EclipseDBViewModel In MyDBs
                MyRegisteredDBXE.Add(db.Save)
            Next
            ' Removes every direct child so the file holds exactly what MyColumns holds.
            MyColumnTypesXE.Elements.Remove()

            For Each Column As EclipseColumnViewModel In MyColumns
                MyColumnTypesXE.Add(Column.Save)
            Next
            MyRegisteredDBXE.Save(MyRegisteredEclipseDatabasesFilename)
            MyColumnTypesXE.Save(MyColumnTypesFilename)
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
    End Sub


    Public ReadOnly Property CloseCommand() As CloseCommand
        Get
            Return New CloseCommand
        End Get
    End Property

    Public ReadOnly Property RegisteredEclipseDatabases() As ObservableCollection(Of EclipseDBViewModel)
        Get
            Return MyDBs
        End Get
    End Property
    Public ReadOnly Property AddDBCommand() As System.Windows.Input.ICommand
        Get
            Return New AddDBCommand
        End Get
    End Property
    Public ReadOnly Property RemoveDBCommand() As System.Windows.Input.ICommand
        Get
            Return New RemoveDBCommand
        End Get
    End Property

    Private MySchemes As New ObservableCollection(Of Object)
    Public ReadOnly Property AddSchemeCommand() As System.Windows.Input.ICommand
        Get
            Return New AddSchemeCommand(Me)
        End Get
    End Property
    Public ReadOnly Property RemoveSchemeCommand() As System.Windows.Input.ICommand
        Get
            Return New RemoveSchemeCommand(Me)
        End Get
    End Property
    ''' <summary>
    ''' Built only while the collection is empty, from the registered-databases file on disk rather
    ''' than from MyRegisteredDBXE; if no scheme is found, a single "Default" scheme is made.
    ''' </summary>
    Public ReadOnly Property DBSchemes() As ObservableCollection(Of Object)
        Get
            If MySchemes.Count = 0 Then
                ' rebuild the schemes collections
                Try
                    Dim schemes = From p In XDocument.Load(Path.Combine(EclipseBrowser.Globals.GetPublicDocumentsFolder(True), RegisteredEclipseDatabasesFilename)).Root.Descendants("EclipseDatabase")
                    For Each db As XElement In schemes
                        If db.@SCHEME IsNot Nothing AndAlso MySchemes.IndexOf(db.@SCHEME) < 0 Then
                            MySchemes.Add(New EclipseDBSchemeViewModel(db.@SCHEME))
                        End If
                    Next
                Catch ex As Exception

                End Try

                If MySchemes.Count = 0 Then
                    MySchemes.Add(New EclipseDBSchemeViewModel("Default"))
                End If
            End If
            Return MySchemes

        End Get
    End Property
    ''' <summary>
    ''' Refuses to remove the last scheme. Any answer other than No deletes it after moving its
    ''' databases to another scheme: index 1 if the deleted one is first, otherwise index 0. E.g.
    ''' with A, B, C, deleting A moves its databases to B and deleting C moves them to A.
    ''' </summary>
    Public Sub DeleteScheme(ByVal scheme As Object)
        If MySchemes.Count = 1 Then
            System.Windows.Forms.MessageBox.Show("Cannot delete the last scheme", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return
        End If
        Dim index = MySchemes.IndexOf(scheme)
        If index >= 0 Then
            If System.Windows.Forms.MessageBox.Show("Please confirm that you wish to delete the scheme named """ + scheme.Name + """?", _
                               "Confirm delete", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.No Then
                For Each db In MyDBs
                    If db.Scheme Is scheme Then
                        db.Scheme = MySchemes(If(index = 0, 1, 0))
                    End If
                Next
                MySchemes.Remove(scheme)
                Save()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves, then notifies the view that DBSchemes changed.
    ''' </summary>
    Public Sub AddScheme(ByVal scheme As EclipseDBSchemeViewModel)
        MySchemes.Add(scheme)
        Save()
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("DBSchemes"))
    End Sub
    ''' <summary>
    ''' True when no startup database is set. Setting it False picks the first registered database;
    ''' True, or an empty list, clears the choice.
    ''' </summary>
    Public Property StartWithLastUsedEclipseDatabase() As Boolean
        Get
            Return MyStartDB Is Nothing
        End Get
        Set(ByVal value As Boolean)
            If Not value AndAlso MyDBs.Count > 0 Then
                MyStartDB = MyDBs(0)
            Else
                MyStartDB = Nothing
            End If
            Save()
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("StartWithLastUsedEclipseDatabase"))
            ' StartWithThisDatabase reads the same field, so both properties are announced.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("StartWithThisDatabase"))
        End Set
    End Property
    ''' <summary>
    ''' Saves but raises no PropertyChanged, so StartWithLastUsedEclipseDatabase is not refreshed by
    ''' this setter.
    ''' </summary>
    Public Property StartWithThisDatabase() As EclipseDBViewModel
        Set(ByVal value As EclipseDBViewModel)
            MyStartDB = value
            Save()
        End Set
        Get
            Return MyStartDB
        End Get
    End Property

    Public ReadOnly Property AddValueCommand() As AddValueCommand
        Get
            Return New AddValueCommand(Me)
        End Get
    End Property
    Public ReadOnly Property RemoveValueCommand() As RemoveValueCommand
        Get
            Return New RemoveValueCommand(Me)
        End Get
    End Property


    Public Sub AddValue()
        ' Adds a free-text column with placeholder label, header and key and selects it for
        ' editing; it reaches disk only when Save runs.
        MyColumns.Add(New EclipseColumnViewModel(New XElement(<ColumnType Width="200" Label=<%= EnterLabelDefaultString %> HeaderText=<%= EnterHeaderTextDefaultString %> Type="Metadata Free" Key="ENTER KEY"></ColumnType>)))
        CurrentSelection = MyColumns.Item(MyColumns.Count - 1)
    End Sub


    ''' <summary>
    ''' Only removes the column from MyColumns; the file changes on the next Save.
    ''' </summary>
    Public Sub RemoveValue(ByVal o As Object)
        MyColumns.Remove(o)
    End Sub

End Class
