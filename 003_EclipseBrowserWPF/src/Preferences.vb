' Holds the browser's preferences: registry key and value names, shared display tables, the list
' of registered databases and the column layout of each named scheme. InitializeGlobalSettings
' runs first. It resolves the report adapter file, and when the global settings XML in the public
' documents folder is absent it builds one from an older program-data preferences file. It then
' fills OldRegisteredEclipseDatabases from that XML, or from numbered registry values when there
' is no root element. Setting a database's Scheme reloads the shared ColumnLayoutArray from that
' scheme's file, and SaveColumnLayout writes it back. Column and ColumnValue convert to and from
' XML elements and the older per-index registry values.
Imports System.Security.AccessControl
Imports System.Windows
Imports System.Windows.Media
Imports EclipseBrowserWPF.EclipseBrowser
Imports Microsoft.Win32
Imports System.Xml.Linq
Imports System.IO
Module Preferences

    Friend Const RegisteredEclipseDatabasesFilename As String = "RegisteredEclipseDatabases.xml"

    Friend Const DefaultPrefsFilename As String = "EclipsePreferences.xml" 'C:\ProgramData\Valnebex\Eclipse

    ' Registry (XML)
    Friend Const REG_LOCATION As String = "HKEY_CURRENT_USER\Software\dornevo\ProEclipse"
    Friend Const REG_VALNEBEX_LOCATION As String = "HKEY_CURRENT_USER\Software\Valnebex\Eclipse\Preferences"

    ' NOTIFY registry keys
    Friend Const REG_NOTIFY_LOCATION As String = "HKEY_CURRENT_USER\Software\DorneVo\ProEclipse"
    ''' <summary>
    ''' Hive and subkey of the same location as REG_LOCATION, kept as separate strings;
    ''' REG_NOTIFY_LOCATION differs only in letter case, which Windows registry key names ignore.
    ''' </summary>
    Friend Const REG_EVENT_HIVE As String = "HKEY_CURRENT_USER"
    Friend Const REG_EVENT_KEYPATH As String = "Software\dornevo\ProEclipse"

#Region "Class"
    ' Registry keys
    Friend Const EclipseNodePathKey As String = "Eclipse Node Path "
    Friend Const PGReportToOpenKey As String = "OpenPolygonReport"
    Friend Const NexusTrialToOpenKey As String = "OpenNexusTrial"
    Friend Const LaunchPGThenOpenReportKey As String = "OpenPGReportAfterLaunch"
    Friend Const LaunchNexusThenOpenTrialKey As String = "OpenNexusTrialAfterLaunch"
    Friend Const StartupDatabaseKey As String = "StartEclipseWithDatabase"

    ' XML Document values
    Friend Const FusionXMLFileFolderKey As String = "FusionXMLFileFolder"
    Friend Const ColumnKey As String = "Column"
    Friend Const DescKey As String = "Descriptor"
    Friend Const WidthKey As String = "Width"
    Private Const MyLastSearchSchemeUsed As String = "LastSearchScheme"       'Registry Key to store the last used scheme for search
    Private Const MyLastQuickViewSchemeUsed As String = "LastQuickViewScheme" 'Registry Key to store the last used scheme for quick view
    Private Const REG_VALNEBEX_SEARCH_LOCATION As String = "HKEY_CURRENT_USER\Software\Valnebex\Eclipse\Search Settings"

    Friend Property LastSearchSchemeUsed() As String
        Get
            ' GetValue returns the "" default when the value name is missing, but Nothing when the
            ' Search Settings key itself does not exist.
            Return Microsoft.Win32.Registry.GetValue(REG_VALNEBEX_SEARCH_LOCATION, MyLastSearchSchemeUsed, "")
        End Get
        Set(ByVal value As String)
            ' SetValue creates the Search Settings key if needed, so the first save also creates
            ' what later reads look in.
            Registry.SetValue(REG_VALNEBEX_SEARCH_LOCATION, MyLastSearchSchemeUsed, value)
        End Set
    End Property

    Friend Property LastQuickViewSchemeUsed() As String
        Get
            Return Microsoft.Win32.Registry.GetValue(REG_VALNEBEX_SEARCH_LOCATION, MyLastQuickViewSchemeUsed, "")
        End Get
        Set(ByVal value As String)
            Registry.SetValue(REG_VALNEBEX_SEARCH_LOCATION, MyLastQuickViewSchemeUsed, value)
        End Set
    End Property
    Friend Const DescValueKey As String = "DescValue"
    Friend Const NotesValueKey As String = "NotesValue"
    Friend Const ClassValueKey As String = "ClassValue"
    Friend Const DescMutExKey As String = "DescMutEx"
    Friend Const NotesMutExKey As String = "NotesMutEx"
    Friend Const ClassMutExKey As String = "ClassMutEx"

    ''' <summary>
    ''' Indices into the three parallel forceplate arrays below; for example, index 2 pairs
    ''' LightPink, "ECL_FPL" and "Left valid".
    ''' </summary>
    Friend Const LeftStrikeIndex As Integer = 2
    Friend Const RightStrikeIndex As Integer = 3
    Friend Const FPDescKey As String = "FPDesc"
    Friend Const FPColourKey As String = "FPColour"
    ''' <summary>
    ''' These three arrays are read by the same index, so they must stay the same length and order.
    ''' </summary>
    Friend ForceplateStrikeColours() As Color = {Colors.White, Colors.Gray, Colors.LightPink, Colors.LightGreen}
    Friend ForceplateStrikeCodes() As String = {"ECL_FPA", "ECL_FPI", "ECL_FPL", "ECL_FPR"}
    Friend ForceplateStrikeDesc() As String = {"Automatic", "Not valid", "Left valid", "Right valid"}
    ''' <summary>
    ''' Defaults that InitializeColumnLayout may overwrite from a scheme file and SaveColumnLayout
    ''' writes back; being shared, they keep the last loaded values when another scheme's file lacks
    ''' them.
    ''' </summary>
    Friend C3DVersionStrings() As String = {"Labeled", "Gap Filled", "Filtered", "Modeled"}
    ''' <summary>
    ''' Shared layout rebuilt by InitializeColumnLayout whenever any database's Scheme is set.
    ''' </summary>
    Friend ColumnLayoutArray As New List(Of Column)
    Friend ReportPolygonReportToFusionPath As String = ""
    Friend FusionXMLFileFolder As String = String.Empty
    ''' <summary>
    ''' Filled and sorted newest-first by InitializeGlobalSettings; EclipseDatabase.Find searches
    ''' it.
    ''' </summary>
    Friend OldRegisteredEclipseDatabases As New List(Of EclipseDatabase)
#End Region

#Region "Properties"
    Public Function GetProgramDataFolder() As String
        ' Combines the common application data folder with the two Globals folder names; the
        ' legacy preferences file and default external file paths are resolved under it.
        Return Path.Combine(Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), Globals.ValnebexFolder), Globals.EclipseFolder)
    End Function

#Region "Loading/Savings Functions"

    Public Sub SaveGlobalSettings()
    End Sub

    Public Sub InitializeFusion()
        ' Loads the map file, then tries the adapter file by bare name, which is resolved against
        ' the current working directory, before the Eclipse folder under public documents; if
        ' neither exists, the stored path is left unchanged.
        SubjectMeasurementsModule.LoadXMLMapFile()
        Dim filepath = Globals.GetPublicDocumentsFolder(False)
        filepath = Path.Combine(filepath, Globals.EclipseFolder)
        filepath = Path.Combine(filepath, SubjectMeasurementsModule.PolygonAdapterFilename)
        If File.Exists(SubjectMeasurementsModule.PolygonAdapterFilename) Then
            ReportPolygonReportToFusionPath = SubjectMeasurementsModule.PolygonAdapterFilename
        ElseIf File.Exists(filepath) Then 'fallback...
            ReportPolygonReportToFusionPath = filepath
        End If
    End Sub

    Public Sub InitializeGlobalSettings()

        ' Called before any path is built from the documents folder; its return value is not used
        ' here.
        Globals.GetPublicDocumentsFolder(True)

        SubjectMeasurementsModule.LoadXMLMapFile()
        ' Same adapter lookup as InitializeFusion, except that the fallback is a fixed folder
        ' under Program Files.
        Dim filepath = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        filepath = Path.Combine(filepath, "dornevo")
        filepath = Path.Combine(filepath, "ProEclipse")
        filepath = Path.Combine(filepath, SubjectMeasurementsModule.PolygonAdapterFilename)
        If File.Exists(SubjectMeasurementsModule.PolygonAdapterFilename) Then
            ReportPolygonReportToFusionPath = SubjectMeasurementsModule.PolygonAdapterFilename
        ElseIf File.Exists(filepath) Then 'fallback...
            ReportPolygonReportToFusionPath = filepath
        End If

        ' Cleared first, so calling this again rebuilds the list instead of appending to it.
        OldRegisteredEclipseDatabases.Clear()
        Dim xe As XElement
        If Not File.Exists(Path.Combine(Globals.GetPublicDocumentsFolder(True), RegisteredEclipseDatabasesFilename)) Then


            'CREATE NEW SETTINGS FILE IN DOCUMENTS FOLDER
            'CONTAINS LOTS OF SETTINGS NOW
            xe = New XElement(<EclipseGlobalSettings></EclipseGlobalSettings>)

            Dim defaultSchemeXE As New XElement(<EclipsePreferences></EclipsePreferences>)

            'see if old preferences file can be imported if it exists, otherwise just half generate needed default.
            If File.Exists(Path.Combine(GetProgramDataFolder, DefaultPrefsFilename)) Then

                'load prefs and take relevant values.
                Dim prefsXE = XDocument.Load(Path.Combine(GetProgramDataFolder, DefaultPrefsFilename)).Root

                ' When the old file lacks one of these attributes, nothing is assigned and the
                ' attribute is not created on xe.
                xe.@Startup = prefsXE.@Startup
                xe.@FusionFile = prefsXE.@FusionFile
                xe.@CurrentFolder = prefsXE.@CurrentFolder

                'add any registered databases here.
                For Each ed In From p In prefsXE.Descendants("EclipseDatabase")
                    xe.Add(ed)
                Next

                'Get data that belongs in regular preference file
                For Each c In From d In prefsXE.Descendants(ColumnKey)
                    ' Column and NodeType elements go to the Default scheme file instead, so a
                    ' later InitializeColumnLayout("Default") picks up the migrated columns.
                    defaultSchemeXE.Add(c)
                Next
                For Each c In From d In prefsXE.Descendants("NodeType")
                    defaultSchemeXE.Add(c)
                Next

            End If


            ' Save failures are swallowed; xe stays in memory, so this run still reads the
            ' migrated databases below.
            Try
                xe.Save(Path.Combine(Globals.GetPublicDocumentsFolder(True), RegisteredEclipseDatabasesFilename))
            Catch ex As Exception
                'empty files as they are default values (will work out a minimal default later)
            End Try
            Try
                defaultSchemeXE.Save(Preferences.GetPrefsFilePath("Default"))
            Catch ex As Exception
                'empty files as they are default values (will work out a minimal default later)
            End Try
        Else
            'load registry file
            xe = XDocument.Load(Path.Combine(Globals.GetPublicDocumentsFolder(True), RegisteredEclipseDatabasesFilename)).Root

        End If

        Dim cnt As Integer = 0

        If xe Is Nothing Then

            Do
                ' Reads numbered values until the first empty or missing one, so a gap in the
                ' numbering ends the list.
                Dim ENFPath As String = CStr(Registry.GetValue(REG_VALNEBEX_LOCATION, EclipseNodePathKey & cnt.ToString, ""))
                If String.IsNullOrEmpty(ENFPath) Then Exit Do
                OldRegisteredEclipseDatabases.Add(New EclipseDatabase(ENFPath))
                cnt += 1
            Loop
        Else
            ' FusionFile was copied in by the import above, so a migrated file carries the old
            ' folder forward.
            FusionXMLFileFolder = If(xe.@FusionFile, "")

            'get registered databases
            For Each nxe In From e In xe.Elements("EclipseDatabase")

                ' Elements reads only direct children; entries without PATH are skipped, and Find
                ' drops a path already added, so for duplicates the first entry wins.
                If nxe.@PATH IsNot Nothing AndAlso EclipseDatabase.Find(nxe.@PATH) Is Nothing Then OldRegisteredEclipseDatabases.Add(New EclipseDatabase(nxe))

            Next
        End If
        ' Sort uses CompareTo, which puts the most recently opened database first.
        OldRegisteredEclipseDatabases.Sort()
    End Sub
#End Region
#End Region

#Region "Private Functions"

    Private Function GetPrefsFilePath(name As String) As String
        ' For example, "Default" becomes "<public documents>\Default.EclipsePreferences"; a scheme
        ' name maps to exactly one file.
        Return Path.Combine(EclipseBrowser.Globals.GetPublicDocumentsFolder(True), name & ".EclipsePreferences")
    End Function

#End Region

#Region "Sub Classes"

    ''' <summary>
    ''' Indexed by EColumnType value: Name gets 200, Files gets 80, every other type gets 100; the
    ''' array has more entries than the enum has values.
    ''' </summary>
    Friend DefaultColumnWidths() As Integer = {200, 80, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100, 100}

#Region "Column Handling Structures"
    ''' <summary>
    ''' One selectable value of a column, with the colour used to show it.
    ''' </summary>
    Friend Class ColumnValue
        Public MyValue As String = ""
        Public MyColour As Color = Colors.Black
        Public Sub New()
        End Sub
        Public Sub New(value As String, colour As Color)
            MyValue = value
            MyColour = colour
        End Sub
        Public Sub New(ByRef xe As XElement)
            MyValue = If(xe.@VALUE, "")
            ' A missing COLOUR falls back to "0", while a non-numeric one makes Integer.Parse
            ' throw out of this constructor.
            Dim colStr = If(xe.@COLOUR, "0")
            MyColour = Globals.Integer2Colour(Integer.Parse(colStr))
        End Sub
        ''' <summary>
        ''' Reads the value named identifier plus index; for example, FPDesc with index 2 reads
        ''' "FPDesc2", and for that key only also "FPColour2" for the colour.
        ''' </summary>
        Public Shared Function FromRegistry(ByVal identifier As String, ByVal index As Integer) As ColumnValue
            Try
                Dim kval As Object
                kval = Registry.GetValue(REG_LOCATION, identifier + index.ToString, Nothing)
                If Not kval Is Nothing Then
                    Dim cv As New ColumnValue
                    cv.MyValue = kval.ToString

                    If identifier = FPDescKey Then
                        ' if we are dealing with FP, read colour from appropriate key
                        kval = Registry.GetValue(REG_LOCATION, FPColourKey + index.ToString, Nothing)
                        If Not kval Is Nothing Then
                            cv.MyColour = Globals.Integer2Colour(Integer.Parse(kval.ToString))
                        End If
                    End If

                    'now we have everything, return
                    Return cv
                End If
            Catch ex As Exception
            End Try
            ' Nothing is returned both for a missing value and for any read or parse error, which
            ' ends the caller's loop.
            Return Nothing
        End Function

        Public Function WriteXML() As XElement
            ' The colour is stored as the integer from Colour2Integer, which the XML constructor
            ' turns back with Integer2Colour.
            Return New XElement(<ColumnValue VALUE=<%= MyValue %> COLOUR=<%= Globals.Colour2Integer(MyColour) %>/>)
        End Function

    End Class
    ''' <summary>
    ''' Describes one list column: its type, header name, width and optional fixed values.
    ''' </summary>
    Friend Class Column

        Private MyType As EColumnType = EColumnType.Name
        Public Property Type() As EColumnType
            Get
                Return MyType
            End Get
            Set(value As EColumnType)
                MyType = value

                If MyType = Preferences.EColumnType.ForcePlate Then
                    ' Fills only the missing slots. With one existing value, the loop adds indices
                    ' 1 to 3 ("Not valid", "Left valid", "Right valid" with their colours). With
                    ' more than four values, nothing is added.
                    If (MyValues.Count <> ForceplateStrikeDesc.Length) Then    'controls what is displayed under preferences...
                        While MyValues.Count < 4
                            MyValues.Add(New ColumnValue(ForceplateStrikeDesc(MyValues.Count), ForceplateStrikeColours(MyValues.Count)))
                        End While
                    End If
                End If
            End Set
        End Property

        Public MyName As String = ""
        Public MyWidth As Integer = 100

        Public MyValues As New List(Of ColumnValue)

        ''' <summary>
        ''' Round-trips through the MUTUALLYEXCLUSIVE attribute; the registry path never sets it, so
        ''' registry-loaded columns stay False.
        ''' </summary>
        Public MyValuesAreMutuallyExclusiveInSession As Boolean = False

        ''' <summary>
        ''' Reads the Column, Descriptor and Width values for one index, plus the numbered value
        ''' list for the four types that have one; Nothing means there is no column at that index or
        ''' a read failed.
        ''' </summary>
        Public Shared Function FromRegistry(ByVal index As Integer) As Column
            Try
                Dim cvType As Object
                cvType = Registry.GetValue(REG_LOCATION, Preferences.ColumnKey + index.ToString, Nothing)
                If Not cvType Is Nothing Then
                    Dim cv As New Column

                    ' Enum.Parse accepts either the member name or its number as text; an
                    ' unparsable value throws and the catch returns Nothing.
                    cv.Type = CInt(System.Enum.Parse(GetType(EColumnType), cvType.ToString()))

                    cvType = Registry.GetValue(REG_LOCATION, Preferences.DescKey + index.ToString, Nothing) ' will be a text description as not unique ie: 6 = 3, does not work in this case
                    If Not cvType Is Nothing Then
                        cv.MyName = cvType.ToString  ' SETS NAME!!!
                    Else
                        cv.MyName = cv.Type.ToString
                    End If

                    cvType = Registry.GetValue(REG_LOCATION, Preferences.WidthKey + index.ToString, Nothing)
                    If Not cvType Is Nothing Then
                        cv.MyWidth = Integer.Parse(cvType.ToString())
                    Else
                        ' Without a stored width, the type's entry in DefaultColumnWidths is used;
                        ' for example, Files gets 80.
                        cv.MyWidth = DefaultColumnWidths(cv.Type)
                    End If

                    Dim valSearch As String = ""

                    ' Only these four types carry fixed values; for the others, valSearch stays
                    ' empty and the list is left as is.
                    Select Case cv.Type
                        Case EColumnType.Description
                            valSearch = DescValueKey
                        Case EColumnType.Notes
                            valSearch = NotesValueKey
                        Case EColumnType.ForcePlate
                            valSearch = FPDescKey
                        Case EColumnType.Classification
                            valSearch = ClassValueKey
                    End Select

                    If valSearch.Length > 0 Then
                        Dim i = 0
                        Dim cvv = ColumnValue.FromRegistry(valSearch, i)
                        ' Cleared only when at least one stored value exists, so the forceplate
                        ' defaults seeded by the Type setter survive when the registry holds none.
                        If Not cvv Is Nothing Then cv.MyValues.Clear()

                        Do While Not cvv Is Nothing
                            cv.MyValues.Add(cvv)
                            i += 1
                            cvv = ColumnValue.FromRegistry(valSearch, i)
                        Loop
                    End If

                    Return cv
                End If
            Catch ex As Exception

            End Try

            Return Nothing
        End Function

        Public Sub New()

        End Sub
        Public Sub New(ByRef xe As XElement)
            Try
                Dim typeS = If(xe.@TYPE, EColumnType.Name.ToString) 'EColumnType.Name is default value
                ' Type is assigned before the values are read, so a ForcePlate column is first
                ' seeded with the four defaults.
                Type = CInt(System.Enum.Parse(GetType(EColumnType), typeS))
                MyName = xe.@NAME
                ' A missing or non-numeric WIDTH throws; the catch shows a message, and the column
                ' keeps the fields set before the failure.
                MyWidth = Integer.Parse(xe.@WIDTH)
                Dim mutS = If(xe.@MUTUALLYEXCLUSIVE, "False")
                MyValuesAreMutuallyExclusiveInSession = Boolean.Parse(mutS)

                Dim data = From nxe In xe.Elements("ColumnValue") Where nxe.@VALUE IsNot Nothing Select nxe

                ' As in FromRegistry, the seeded defaults are replaced only when the element has
                ' ColumnValue children with a VALUE.
                If data.Count > 0 Then MyValues.Clear()
                For Each vxe In data
                    MyValues.Add(New ColumnValue(vxe))
                Next
            Catch ex As Exception
                MsgBox("Error parsing preferences: " & ex.Message, MsgBoxStyle.Critical, "ERROR")
            End Try
        End Sub
        Public Function WriteXML() As XElement
            ' The element name comes from ColumnKey and TYPE is written as the enum name, matching
            ' what InitializeColumnLayout and the XML constructor read back.
            Dim nxe = New XElement(<<%= ColumnKey %> TYPE=<%= Type.ToString %> NAME=<%= MyName %> WIDTH=<%= MyWidth.ToString %> MUTUALLYEXCLUSIVE=<%= MyValuesAreMutuallyExclusiveInSession.ToString %>></>)
            For Each v In MyValues
                nxe.Add(v.WriteXML)
            Next
            Return nxe

        End Function

    End Class
#End Region

    ''' <summary>
    ''' Wraps a definition element (KEY, TEXTBOX, BUTTON, DEFAULT) and a current path that starts
    ''' from DEFAULT and can be overridden from saved XML.
    ''' </summary>
    Friend Class EclipseExternalFilePath
        Private MyXE As XElement
        Private MyPath As String
        Public ReadOnly Property Key() As String
            Get
                Return MyXE.@KEY
            End Get
        End Property
        Public ReadOnly Property TextBoxID() As String
            Get
                Return MyXE.@TEXTBOX
            End Get
        End Property

        Public ReadOnly Property ButtonID() As String
            Get
                Return MyXE.@BUTTON
            End Get
        End Property
        Public Property FilePath() As String
            Get
                Return MyPath
            End Get
            Set(ByVal val As String)
                MyPath = val
            End Set
        End Property
        Public Sub New(ByRef xe As XElement)
            MyXE = xe
            ' DEFAULT is resolved under the program data folder; if DEFAULT is already rooted,
            ' Path.Combine returns it unchanged.
            MyPath = Path.Combine(GetProgramDataFolder(), xe.@DEFAULT)

        End Sub
        Public Sub ReadXML(ByRef xe As XElement)
            ' Only the first Path child with a matching KEY is used; with no match, the default
            ' path stays.
            Dim xes = From nxe In xe.Elements("Path") Where nxe.@KEY = Key Select nxe
            If xes.Count > 0 Then
                MyPath = xes(0).@PATH
            End If
        End Sub
        Public Function WriteXML() As XElement
            Return New XElement(<Path KEY=<%= Key %> PATH=<%= MyPath %>/>)
        End Function
    End Class

    ''' <summary>
    ''' Values run from 0 to 14 and are used directly as indices into DefaultColumnWidths, so
    ''' members must not be reordered or renumbered.
    ''' </summary>
    Friend Enum EColumnType
        Name = 0
        Files
        Created
        Modified
        Description
        Notes
        Type
        ForcePlate
        Classification
        Gender
        Side
        Diagnosis
        Injury
        Pathology
        Activity
    End Enum

#Region "EclipseDatabase"
    ''' <summary>
    ''' A registered database, identified by its ENF file path, with its last-opened time and the
    ''' name of its preference scheme.
    ''' </summary>
    Friend Class EclipseDatabase
        Implements IComparable

        Private MyPath As String ' Database.ENFPath
        Private MyLastOpenedTime As DateTime = DateTime.MinValue
        Private MyPreferenceScheme As String = "Default" 'Database.PreferenceScheme
        Public Shared Function Find(ByVal path As String) As EclipseDatabase
            ' Searches the shared registered list for an exact path match; returns Nothing when
            ' the path is not registered.
            Return OldRegisteredEclipseDatabases.Find(Function(item As EclipseDatabase) item.MyPath = path)
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return Path.GetFileNameWithoutExtension(MyPath)
            End Get
        End Property
        Public ReadOnly Property Folder() As String
            Get
                Return Path.GetDirectoryName(MyPath)
            End Get
        End Property

        ''' <summary>
        ''' Loads columns only from top-level Column elements that have a TYPE. If the file is
        ''' missing or yields no columns, the layout becomes one column per EColumnType with default
        ''' names and widths.
        ''' </summary>
        Public Shared Sub InitializeColumnLayout(schemeName As String)
            ColumnLayoutArray.Clear()

            If File.Exists(GetPrefsFilePath(schemeName)) Then
                Dim xe = XDocument.Load(GetPrefsFilePath(schemeName)).Root
                Dim data = From nxe In xe.Elements(Preferences.ColumnKey) Where nxe.@TYPE IsNot Nothing Select nxe
                For Each c In data
                    ColumnLayoutArray.Add(New Column(c))
                Next

                'Code to export and load C3D Version Strings. This handles the legacy code and should only have the labelled version will be changed and will be unique to each database
                If xe.Elements("C3DVersionStrings") IsNot Nothing Then
                    ' The attribute axis on the element sequence reads from the first matching
                    ' element; a missing attribute keeps the current array value.
                    C3DVersionStrings(0) = If(xe.Elements("C3DVersionStrings").@Version1, C3DVersionStrings(0))
                    C3DVersionStrings(1) = If(xe.Elements("C3DVersionStrings").@Version2, C3DVersionStrings(1))
                    C3DVersionStrings(2) = If(xe.Elements("C3DVersionStrings").@Version3, C3DVersionStrings(2))
                    C3DVersionStrings(3) = If(xe.Elements("C3DVersionStrings").@Version4, C3DVersionStrings(3))
                End If
            End If

            If ColumnLayoutArray.Count = 0 Then
                For Each colType As EColumnType In System.Enum.GetValues(GetType(EColumnType))
                    Dim nc As New Column
                    nc.Type = colType
                    nc.MyName = colType.ToString
                    nc.MyWidth = DefaultColumnWidths(nc.Type)
                    ColumnLayoutArray.Add(nc)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Writes the whole shared layout and the version strings; a save error is shown to the
        ''' user and the previous file stays as it was.
        ''' </summary>
        Public Shared Sub SaveColumnLayout(schemeName As String)
            Dim xe As New XElement(<EclipsePreferences></EclipsePreferences>)
            For Each column In ColumnLayoutArray
                xe.Add(column.WriteXML)
            Next
            xe.Add(<C3DVersionStrings Version1=<%= C3DVersionStrings(0) %> Version2=<%= C3DVersionStrings(1) %> Version3=<%= C3DVersionStrings(2) %> Version4=<%= C3DVersionStrings(3) %>/>)

            Try
                xe.Save(GetPrefsFilePath(schemeName))
            Catch ex As Exception
                MessageBox.Show("Could not save preferences: " & ex.Message, "Eclipse Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End Sub

        Public Property Scheme() As String
            Get
                Return MyPreferenceScheme
            End Get
            Set(value As String)
                ' Setting the scheme replaces the shared ColumnLayoutArray for every caller, not
                ' just this database.
                MyPreferenceScheme = value
                InitializeColumnLayout(MyPreferenceScheme)
            End Set
        End Property

        Public ReadOnly Property ENFPath() As String 'Database.ENFPath
            Get
                Return MyPath
            End Get
        End Property 'assume all files found in same place

        Public ReadOnly Property LastOpened() As DateTime
            Get
                Return MyLastOpenedTime
            End Get
        End Property
        Public Sub SetTimeStamp()
            MyLastOpenedTime = DateTime.Now
        End Sub
        Public Sub New(p As String)
            MyPath = p
        End Sub
        Public Sub New(ByRef xe As XElement)
            Try
                MyPath = xe.@PATH
                ' A missing or unreadable date is left at its minimum, so the scheme is still read.
                DateTime.TryParse(xe.@LASTOPENED, MyLastOpenedTime)
                MyPreferenceScheme = If(xe.@SCHEME, "Default")
            Catch ex As Exception
                'lazy parse
            End Try
        End Sub

        Public Function WriteXML() As XElement
            ' The time is written with DateTime.ToString, and the constructor reads it with
            ' TryParse; both use the current culture, so the value round-trips on the same machine
            ' settings.
            Return New XElement(<EclipseDatabase PATH=<%= MyPath %> LASTOPENED=<%= MyLastOpenedTime.ToString %> SCHEME=<%= MyPreferenceScheme %>/>)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' A string compares against the path, while another EclipseDatabase is equal only if
            ' it is the same instance.
            If TypeOf obj Is String Then
                Return CStr(obj) = MyPath
            ElseIf TypeOf obj Is EclipseDatabase Then
                Return (obj Is Me)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Orders by newest first. With A opened at 10:00 and B at 11:00, A.CompareTo(B) returns 1,
        ''' so A sorts after B. Objects of another type compare as 0.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            Dim b = TryCast(obj, EclipseDatabase)
            If b IsNot Nothing Then
                If b.MyLastOpenedTime > MyLastOpenedTime Then
                    Return 1
                ElseIf b.MyLastOpenedTime < MyLastOpenedTime Then
                    Return -1
                End If
            End If
            Return 0
        End Function

        Public Overrides Function ToString() As String
            Return Name & " (" & Folder & ")"
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Bundles a column, a list entry node and its list view item, so they can be passed together
    ''' as one object.
    ''' </summary>
    Friend Class FixedValueDropDownUtilityClass
        Public MyColumn As Column
        Public MyListViewEntry As EclipseNodeBaseClass
        Public MySubItem As Windows.Controls.ListViewItem
        Public Sub New(ByRef col As Column, ByRef lve As EclipseNodeBaseClass, ByRef sublvi As Windows.Controls.ListViewItem)
            MyColumn = col
            MyListViewEntry = lve
            MySubItem = sublvi
        End Sub
    End Class

#End Region

End Module
