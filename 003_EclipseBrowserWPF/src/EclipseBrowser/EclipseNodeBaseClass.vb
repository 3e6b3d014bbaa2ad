' Defines the abstract base for nodes in a browsable tree built over folders and files on disk.
' Each node keeps its parent, an ID taken from Globals.NextID, a node type, a list of file groups
' and an XML tree of metadata sections and keys. ReadMetaData parses the node's INI-style metadata
' file into that tree through SetMetaDataValue, and SaveMetaDataFile writes the tree back as
' [section] and key=value lines. MetaDataValue loads the tree on first use and maps stored strings
' through the MetaDataCode table in the global settings XML. AddFile settles the node type from
' the files attached, and CompareTo orders sibling nodes by the type's sort settings.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports FastDirectorySearch
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports EclipseBrowserWPF.EclipseBrowser
Imports Microsoft.VisualBasic.FileIO


Namespace EclipseBrowser
    ''' <summary>
    ''' Subclasses supply renaming, deletion, folder status and children. The base class reports no
    ''' children, no subfolders and an unknown drive type.
    ''' </summary>
    <DebuggerDisplay("Name = {Name}")>
    Friend MustInherit Class EclipseNodeBaseClass
        Implements IComparable(Of EclipseNodeBaseClass)

        ''' <summary>
        ''' Cache filled by the first call to GetStaticDataDictionary. Nothing in this class resets
        ''' it, so later changes to the underlying files are not picked up.
        ''' </summary>
        Private MyStaticDataDictionary As Dictionary(Of String, Object) = Nothing

        ''' <summary>
        ''' Metadata as an XML tree of Section elements with a NAME attribute, each holding Key
        ''' elements with a NAME attribute and a text value. It is Nothing until ReadMetaData or
        ''' SaveMetaDataFile fills it.
        ''' </summary>
        Protected MyMetaDataInformation As XElement
        ''' <summary>
        ''' File groups attached to this node. AddFile merges non-metadata files into one group per
        ''' file type and keeps a single metadata group.
        ''' </summary>
        Protected MyEclipseFiles As List(Of EclipseFileGroup) = New List(Of EclipseFileGroup)
        ''' <summary>
        ''' Starts as the unknown type, and SetNodeType never switches a node back to it.
        ''' </summary>
        Protected MyEclipseNodeType As EclipseNodeType = NodeAndFileTypes.UnknownNodeType
        Protected MyID As Integer
        Protected MyParentNode As EclipseNodeBaseClass = Nothing
        Protected MyFPStrikes As Hashtable = New Hashtable
        Private _Name As String
        ''' <summary>
        ''' MinValue means the creation time has not been worked out yet. AddFile sets it back to
        ''' MinValue so that CreatedTime recomputes it.
        ''' </summary>
        Protected MyCreatedTime As DateTime = DateTime.MinValue

        Friend MustOverride Function Rename(ByVal newName As String) As Boolean
        Public MustOverride Sub Delete()
        ''' <summary>
        ''' NodePath, CreatedTime, SetNodeType and RenameAssociatedFiles all branch on this flag.
        ''' </summary>
        Public MustOverride ReadOnly Property IsFolder As Boolean
        Public Property Name() As String
            Get

                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value


            End Set
        End Property

        ''' <summary>
        ''' Assigned once in the constructor from the shared counter.
        ''' </summary>
        Public ReadOnly Property ID() As Integer
            Get
                Return MyID
            End Get
        End Property

        Public Overridable Sub Expand()

        End Sub

        Public Overridable ReadOnly Property HasSubFolder() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property HasCheckedForSubFolders() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Replaces the in-memory tree with the type's defaults, then lays the file's entries over
        ''' them.
        ''' </summary>
        Public Overridable Sub Update()
            ReadMetaData()
        End Sub

        Public Overridable Sub RedoSort()

        End Sub

        ''' <summary>
        ''' Read by index through the default FoundValue property, and by CompareTo when the sort
        ''' key is SEARCHEDDATA.
        ''' </summary>
        Private MyFoundValues As New List(Of Object)
        Public Property FoundValues() As List(Of Object)
            Get
                Return MyFoundValues
            End Get
            Set(ByVal value As List(Of Object))
                MyFoundValues = value
            End Set
        End Property

        ''' <summary>
        ''' An index past the end gives an empty string instead of an error. For example, index 3
        ''' with two found values returns "".
        ''' </summary>
        Default Public ReadOnly Property FoundValue(ByVal index As Integer) As Object
            Get
                If MyFoundValues.Count > index Then
                    Return MyFoundValues.Item(index)
                End If
                Return ""
            End Get
        End Property

        Public Overridable ReadOnly Property DriveType() As IO.DriveType
            Get
                Return IO.DriveType.Unknown
            End Get
        End Property

        ''' <summary>
        ''' Tests this node against the query. On a match it climbs parent links until it reaches a
        ''' node whose type is the query's return type, and records nothing if the chain runs out
        ''' first. NodeCount counts each visit that gets past the cancellation check, whether or not
        ''' it matches.
        ''' </summary>
        Public Overridable Function Search(ByVal cs As CurrentSearch) As EclipseNodeBaseClass
            Dim Node As EclipseNodeBaseClass
            If cs.SearchCancelled Then
                Return Nothing
            End If
            cs.NodeCount += 1
            Node = Nothing
            If cs.Query.Search(Me) Then
                ' For example, if a match's type differs but its parent's type is the return type,
                ' the parent is recorded instead of the matching node.
                Node = Me
                'remove any nodes with the wrong type
                Do Until (Node Is Nothing) OrElse (Node.NodeType Is cs.Query.ReturnType)
                    Node = Node.Parent
                Loop
            End If
            If (Node IsNot Nothing) Then
                cs.Results.AddChild(Node)
                ' A fresh list is appended for each result and the query fills Values.Last. This
                ' keeps Values index-aligned with the children added to cs.Results.
                cs.Values.Add(New List(Of Object))
                cs.Query.GetVariableValues(cs.Values.Last)
            End If

            Return Node
        End Function
        ''' <summary>
        ''' Depth-first search by ID that checks this node before its descendants and returns
        ''' Nothing when no node in the subtree matches. The base Children list is empty, so a node
        ''' without an override checks only itself.
        ''' </summary>
        Public Function FindEclipseNode(ByVal NodeID As Integer) As EclipseNodeBaseClass
            If MyID = NodeID Then
                Return Me
            End If
            For Each child In Children
                Dim node = child.FindEclipseNode(NodeID)
                If node IsNot Nothing Then
                    Return node
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Checks only this node's own file groups, not its children. It returns this node when any
        ''' group holds the path.
        ''' </summary>
        Public Function FindEclipseNodeWithPath(ByVal filePath As String) As EclipseNodeBaseClass
            For Each fileGroup In MyEclipseFiles
                If fileGroup.FindFile(filePath) IsNot Nothing Then
                    Return Me
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Walks up the parent chain to the first node whose stereotype equals the target, then
        ''' lists that node's entries through EnumMetaDataEntries. An empty target makes the current
        ''' node answer. If no ancestor matches, the result is "".
        ''' </summary>
        Public Function EnumDiscreteData(ByVal targetStereotype As String, ByVal section As String) As String
            If (Not String.IsNullOrEmpty(targetStereotype)) AndAlso Stereotype <> targetStereotype Then
                If Parent IsNot Nothing Then
                    Return Parent.EnumDiscreteData(targetStereotype, section)
                End If
            Else
                Return EnumMetaDataEntries(section)
            End If
            Return ""
        End Function

        Public Overridable ReadOnly Property HasChildren() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overridable Function CreateChild(ByVal nodeType As EclipseNodeType, Optional ByVal name As String = "") As Integer
            Return 0
        End Function

        ''' <summary>
        ''' Uses the node type's image name. When that is empty, it falls back to the first
        ''' registered node type whose stereotype equals this node's TYPE metadata value, and
        ''' otherwise returns the empty name.
        ''' </summary>
        Public Overridable ReadOnly Property Image() As String
            Get
                Dim i As String = MyEclipseNodeType.ImageName

                If String.IsNullOrEmpty(i) Then
                    ' MetaDataValue is evaluated again for each candidate type that Find tests.
                    Dim ent = NodeAndFileTypes.EclipseNodeTypes.Find(Function(f) f.Stereotype = MetaDataValue("", "TYPE"))
                    If ent IsNot Nothing Then
                        Return ent.ImageName
                    End If
                End If
                Return i
            End Get
        End Property

        Public ReadOnly Property Colour As Windows.Media.Color
            Get
                Return MyEclipseNodeType.Colour
            End Get
        End Property
        ''' <summary>
        ''' Prefers the path of an attached metadata group. Otherwise it builds the expected path in
        ''' NodePath from Name, a dot, the node type code and the metadata file type's first
        ''' extension. So a node A of type code T gives NodePath\A.T followed by that extension.
        ''' </summary>
        Public ReadOnly Property MetaDataFilePath() As String
            Get
                Dim mdf = MyEclipseFiles.Find(Function(item) item.FileType Is NodeAndFileTypes.MetaDataFileType)
                If mdf IsNot Nothing Then
                    Return mdf.FilePath
                End If
                Return Path.Combine(NodePath, Name & "." & MyEclipseNodeType.NodeType & NodeAndFileTypes.MetaDataFileType.Extensions(0))
            End Get
        End Property



        ''' <summary>
        ''' Checks this node, then the nodes linked through AssociatedNodes, then repeats both
        ''' checks on each ancestor in turn. Types are compared by reference, and the first hit is
        ''' returned, or Nothing if none is found.
        ''' </summary>
        Public Function GetNodeOfType(ByVal nodeType As EclipseNodeType) As EclipseNodeBaseClass
            If MyEclipseNodeType Is nodeType Then
                Return Me
            End If
            For Each child In AssociatedNodes
                If child.MyEclipseNodeType Is nodeType Then
                    Return child
                End If
            Next
            If Parent IsNot Nothing Then
                Return Parent.GetNodeOfType(nodeType)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The base returns Nothing. AssociatedNodes calls this on the parent to resolve linked
        ''' nodes, so it finds them only when the parent overrides it.
        ''' </summary>
        Public Overridable Function GetChildNodeWithNameAndType(ByVal name As String, ByVal type As EclipseNodeType) As Object
            Return Nothing
        End Function
        Public ReadOnly Property NodeType() As EclipseNodeType
            Get

                Return MyEclipseNodeType
            End Get
        End Property
        ''' <summary>
        ''' A folder's path is its parent's path joined with its name, and a root folder's path is
        ''' just its name. A non-folder node shares its parent's path because its files sit in the
        ''' parent folder, so such a node needs a parent here.
        ''' </summary>
        Public Overridable ReadOnly Property NodePath() As String
            Get

                If IsFolder Then
                    If MyParentNode Is Nothing Then
                        Return Name
                    End If
                    Return Path.Combine(MyParentNode.NodePath, Name)
                End If
                Return MyParentNode.NodePath
            End Get
        End Property

        Public Overridable ReadOnly Property Stereotype() As String
            Get
                Return MyEclipseNodeType.Stereotype
            End Get
        End Property

        ''' <summary>
        ''' Loads metadata if needed, then copies the child elements of the first Section named
        ''' Stereotype_INFO, found at any depth, into a name-to-value dictionary. It returns an
        ''' empty dictionary when there is no metadata or no such section.
        ''' </summary>
        Public Function GetMetaDataDictionary() As Dictionary(Of String, String)
            Dim dict As New Dictionary(Of String, String)
            If MyMetaDataInformation Is Nothing Then
                ReadMetaData()
            End If
            If MyMetaDataInformation Is Nothing Then
                Return dict
            End If
            Dim sects = From p In MyMetaDataInformation.Descendants(XName.Get("Section", "")) Where p.@NAME = Stereotype & "_INFO" Select p
            If sects.Count < 1 Then
                Return dict
            End If
            For Each xkey In sects(0).Elements
                dict.Add(xkey.@NAME, xkey.Value)
            Next
            Return dict
        End Function
        ''' <summary>
        ''' Built once, then cached. If the file Name plus FILETYPE_VSK exists in NodePath, each
        ''' column of the matching ColumnBaseType entry takes the first StaticParameter whose
        ''' PARAMNAME attribute equals the column's PARAMVALUE. The value of that parameter's
        ''' VALUENAME attribute is stored under the column's NAME. If the file Name plus
        ''' FILETYPE_C3D exists, columns are then read from its parameters by GROUP and PARAMETER,
        ''' according to the declared TYPE.
        ''' </summary>
        Public Function GetStaticDataDictionary() As Dictionary(Of String, Object)
            If MyStaticDataDictionary IsNot Nothing Then
                Return MyStaticDataDictionary
            End If
            MyStaticDataDictionary = New Dictionary(Of String, Object)
            If IO.File.Exists(Path.Combine(NodePath, Name & FILETYPE_VSK)) Then
                Dim vskXdoc = XDocument.Load(Path.Combine(NodePath, Name & FILETYPE_VSK)).Root
                Dim xStatics = From t In XMLDefaults.EclipseColumnBaseTypes.Descendants(XName.Get("ColumnBaseType", "")) Where t.@FileExtension = FILETYPE_VSK Select t
                If xStatics.Count >= 1 Then
                    For Each column In xStatics(0).Elements
                        Dim xElm = (From u In vskXdoc.Descendants(XName.Get("StaticParameter", "")) Where u.Attribute(column.@PARAMNAME).Value = column.@PARAMVALUE Select u)
                        If xElm.Count >= 1 Then
                            ' A parameter that lacks the VALUENAME attribute stores an empty
                            ' string, and a column with no matching parameter adds no entry.
                            MyStaticDataDictionary.Add(column.@NAME, If(xElm(0).Attribute(column.@VALUENAME) IsNot Nothing, xElm(0).Attribute(column.@VALUENAME).Value, ""))
                        End If
                    Next
                End If

            End If

            If IO.File.Exists(Path.Combine(NodePath, Name & FILETYPE_C3D)) Then
                Dim C3DFile = New C3DLibrary.C3DFile(Path.Combine(NodePath, Name & FILETYPE_C3D))
                Dim xStatics = From t In XMLDefaults.EclipseColumnBaseTypes.Descendants(XName.Get("ColumnBaseType", "")) Where t.@FileExtension = FILETYPE_C3D Select t
                If xStatics.Count >= 1 Then
                    For Each xcolumn In xStatics(0).Elements
                        Select Case xcolumn.@TYPE
                            Case DATATYPE_DOUBLE
                                ' Scalar types read index 0. The last argument is NaN, 0 or "" to
                                ' match the column type. Columns with any other TYPE are skipped.
                                MyStaticDataDictionary.Add(xcolumn.@NAME, C3DFile.GetParameterValue(xcolumn.@GROUP, xcolumn.@PARAMETER, 0, Double.NaN))
                            Case DATATYPE_INTEGER
                                MyStaticDataDictionary.Add(xcolumn.@NAME, C3DFile.GetParameterValue(xcolumn.@GROUP, xcolumn.@PARAMETER, 0, 0))
                            Case DATATYPE_STRING
                                MyStaticDataDictionary.Add(xcolumn.@NAME, C3DFile.GetParameterValue(xcolumn.@GROUP, xcolumn.@PARAMETER, 0, ""))
                            Case DATATYPE_STRINGARRAY
                                ' String arrays read every index from 0 to length-1. A length of 0
                                ' adds no entry at all, so callers must allow the key to be
                                ' missing.
                                Dim length = C3DFile.GetParameterLength(xcolumn.@GROUP, xcolumn.@PARAMETER)
                                If length > 0 Then
                                    Dim values(length - 1) As String
                                    For i = 0 To length - 1
                                        values(i) = C3DFile.GetParameterValue(xcolumn.@GROUP, xcolumn.@PARAMETER, i, "").ToString
                                    Next
                                    MyStaticDataDictionary.Add(xcolumn.@NAME, values)
                                End If
                        End Select

                    Next
                End If
            End If
            Return MyStaticDataDictionary
        End Function
        ''' <summary>
        ''' Builds the union of metadata key names across all children, in first-seen order and
        ''' without duplicates. Each child's metadata is loaded if it has not been read yet.
        ''' </summary>
        Public Function GetChildMetaDataKeys() As List(Of String)
            Dim Keys As New List(Of String)
            For Each child In Children
                Dim metaData = child.GetMetaDataDictionary()
                For Each Key In metaData.Keys
                    If Keys.Find(Function(s) s = Key) Is Nothing Then
                        Keys.Add(Key)
                    End If
                Next
            Next
            Return Keys
        End Function

        ''' <summary>
        ''' A text file in the parent's folder named Name.BACKUPS, holding one backup path per line.
        ''' It needs a parent node.
        ''' </summary>
        Private ReadOnly Property BackupFilename() As String
            Get
                Return Path.Combine(Parent.NodePath, Name & ".BACKUPS")
            End Get
        End Property

        ''' <summary>
        ''' Lists only the backup paths that still exist on disk. A read error stops the scan and
        ''' returns what was gathered up to that point.
        ''' </summary>
        Public Function GetBackupReferences() As List(Of String)
            Dim references As New List(Of String)
            Try
                If File.Exists(BackupFilename) Then
                    For Each reference In File.ReadAllLines(BackupFilename)
                        If File.Exists(reference) Then
                            references.Add(reference)
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
            Return references
        End Function

        ''' <summary>
        ''' Appends a path by growing the array and rewriting the whole file. Duplicates are not
        ''' checked, and exceptions are caught here without being reported.
        ''' </summary>
        Public Sub AddBackupReference(backupPath As String)
            Try
                Dim backups As String() = {}
                If File.Exists(BackupFilename) Then
                    backups = File.ReadAllLines(BackupFilename)
                End If
                ' ReDim Preserve to the old length adds one slot. For example, two existing lines
                ' become three, with the new path at index 2.
                ReDim Preserve backups(backups.Length)
                backups(backups.Length - 1) = backupPath
                File.WriteAllLines(BackupFilename, backups)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Rewrites the list without the lines equal to backupPath (case-sensitive) and without
        ''' blank lines. It also deletes the backup file itself if present, and removes the .BACKUPS
        ''' file once no entries remain.
        ''' </summary>
        Public Sub RemoveBackupReference(backupPath As String)
            Try
                Dim backups As String() = {}
                If File.Exists(BackupFilename) Then
                    backups = File.ReadAllLines(BackupFilename)
                End If
                Dim newBackups As New List(Of String)
                For Each backup In backups
                    If backup <> backupPath AndAlso Not String.IsNullOrEmpty(backup) Then
                        newBackups.Add(backup)
                    End If
                Next
                If File.Exists(backupPath) Then
                    ' The file is deleted permanently, not moved to the recycle bin, and a dialog
                    ' appears only if an error occurs.
                    My.Computer.FileSystem.DeleteFile(backupPath, UIOption.OnlyErrorDialogs, RecycleOption.DeletePermanently)
                End If
                If newBackups.Count = 0 Then
                    If File.Exists(BackupFilename) Then
                        My.Computer.FileSystem.DeleteFile(BackupFilename, UIOption.OnlyErrorDialogs, RecycleOption.DeletePermanently)
                    End If
                Else
                    File.WriteAllLines(BackupFilename, newBackups)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' An empty key gives "" and an empty section means Stereotype_INFO. When exactly one
        ''' top-level section has that name, only its keys are searched. When there are none or
        ''' several, the first key with that name anywhere in the tree is used. Empty stored values
        ''' count as missing.
        ''' </summary>
        Public Property MetaDataValue(ByVal section As String, ByVal key As String) As String
            Get
                Dim result As String = Nothing
                Try
                    'get definition for key
                    'if key description is supplied then use it else get default
                    If String.IsNullOrEmpty(key) Then
                        Return ""
                    End If
                    If String.IsNullOrEmpty(section) Then
                        section = Stereotype & "_INFO"
                    End If
                    If MyMetaDataInformation Is Nothing Then
                        ReadMetaData()
                    End If
                    Dim keys = From keyEntries In MyMetaDataInformation.Elements(XName.Get("Section", "")) Where keyEntries.@NAME = section Select keyEntries
                    If keys.Count = 1 Then
                        Dim keysInSection = From keyEntries In keys(0).Elements(XName.Get("Key", "")) Where keyEntries.@NAME = key Select keyEntries
                        If keysInSection.Count >= 1 Then
                            If Not String.IsNullOrEmpty(keysInSection(0).Value) Then
                                result = keysInSection(0).Value
                            End If
                        End If
                    Else
                        keys = From keyEntries In MyMetaDataInformation.Descendants(XName.Get("Key", "")) Where keyEntries.@NAME = key Select keyEntries
                        If keys.Count >= 1 Then
                            If Not String.IsNullOrEmpty(keys(0).Value) Then
                                result = keys(0).Value
                            End If
                        End If
                    End If
                    ' A missing value becomes the InternalString of a default MetaDataCode whose
                    ' KeyStartsWith prefixes the key. A stored value equal to a code's
                    ' ExternalString is turned into that code's InternalString. Each mapping
                    ' applies only when exactly one code entry matches.
                    If result Is Nothing Then
                        Dim internalVals = From e In XMLDefaults.GlobalSettingsXML.Descendants(XName.Get("MetaDataCode", "")) Where key.StartsWith(e.@KeyStartsWith) AndAlso GetBoolean(e.@<Default>, False) Select e
                        If internalVals.Count = 1 Then
                            result = internalVals(0).@InternalString
                        End If
                    Else
                        Dim codes = From e In XMLDefaults.GlobalSettingsXML.Descendants(XName.Get("MetaDataCode", "")) Where key.StartsWith(e.@KeyStartsWith) AndAlso (result = e.@ExternalString) Select e
                        If codes.Count = 1 Then
                            result = codes(0).@InternalString
                        End If

                    End If
                    Return If(result, "")
                Catch ex As Exception
                    ' Any failure returns whatever had been found so far, or "".
                    Return If(result, "")
                End Try

            End Get
            Set(ByVal value As String)
                ' Saves the whole file and raises the browser's edit event for this node only when
                ' SetMetaDataValue reports a change. Other exceptions are ignored here, although a
                ' failed save shows its own message.
                Try
                    If SetMetaDataValue(section, key, value) Then
                        SaveMetaDataFile(MetaDataFilePath)
                        Globals.CurrentBrowser.RaiseEditDataEvent(ID, section, "", key)
                    End If

                Catch ex As Exception
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Removes the first key with that name from the named top-level section and saves. Unlike
        ''' the getter, it does not map an empty section to Stereotype_INFO and does not load
        ''' metadata first. With no tree loaded, the exception is caught and nothing changes.
        ''' </summary>
        Public Sub ClearMetaDataValue(ByVal section As String, ByVal key As String)
            Try
                Dim targetSection = From s In MyMetaDataInformation.Elements(XName.Get("Section", "")) Where s.@NAME = section Select s
                If targetSection.Count = 0 Then
                    Return
                End If
                Dim targetKey = From t In targetSection(0).Elements(XName.Get("Key", "")) Where t.@NAME = key Select t
                If targetKey.Count = 0 Then
                    Return
                End If
                targetKey(0).Remove()
                SaveMetaDataFile(MetaDataFilePath)
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Works like the MetaDataValue setter but raises no edit event. Section is passed ByRef,
        ''' so an empty section comes back filled with Stereotype_INFO.
        ''' </summary>
        Public Sub ClientSetMetaDataValue(ByRef section As String, ByVal key As String, ByVal value As String)
            If SetMetaDataValue(section, key, value) Then
                SaveMetaDataFile(MetaDataFilePath)
            End If
        End Sub
        ''' <summary>
        ''' Changes only the in-memory tree, and returns True when a key's stored text actually
        ''' changed so callers know to save. The value is first normalized: a value equal to a
        ''' matching code's external or internal string is stored as its external string. If any
        ''' matching entry is marked Default, the value counts as computed.
        ''' </summary>
        Private Function SetMetaDataValue(ByRef section As String, ByVal key As String, ByVal value As String) As Boolean
            Dim vComputed As Boolean
            Dim xSection, xKey As XElement
            Dim KeyValue As String = value

            'is meta data value a computed value?
            Dim xEntries = From e In XMLDefaults.GlobalSettingsXML.Descendants(XName.Get("MetaDataCode", "")) Where key.StartsWith(e.@KeyStartsWith) AndAlso (e.@ExternalString = KeyValue OrElse e.@InternalString = KeyValue) Select e
            vComputed = False
            ' When several entries match, the last one decides KeyValue, while any matching
            ' default entry sets vComputed.
            For Each xEntry In xEntries
                KeyValue = xEntry.@ExternalString
                If GetBoolean(xEntry.@<Default>, False) Then
                    vComputed = True
                End If
            Next

            ' Section is ByRef, so this default name flows back to the caller.
            If String.IsNullOrEmpty(section) Then
                section = Stereotype + "_INFO"
            End If

            If MyMetaDataInformation Is Nothing Then
                ReadMetaData()
            End If
            ' Copied to a local because a ByRef parameter cannot be used inside a query
            ' expression.
            Dim sectionName As String = section
            Dim keys = From keyEntries In MyMetaDataInformation.Elements(XName.Get("Section", "")) Where keyEntries.@NAME = sectionName Select keyEntries
            If keys.Count = 0 Then
                ' Missing sections are created at the top level, which is where MetaDataValue,
                ' EnumMetaDataEntries and SaveMetaDataFile look.
                xSection = New XElement(<Section NAME=<%= section %>/>)
                MyMetaDataInformation.Add(xSection)
            Else
                xSection = keys(0)
            End If
            keys = From keyEntries In xSection.Elements(XName.Get("Key", "")) Where keyEntries.@NAME = key Select keyEntries
            If keys.Count = 0 Then
                'do not save external keys that are not in internal keys
                If vComputed Then
                    ' A computed value for a key not yet stored is not written. For example,
                    ' setting an absent key to a default code's string returns False and adds no
                    ' key, though the section may already have been created.
                    Return False
                End If
                xKey = New XElement(<Key NAME=<%= key %>/>)
                xSection.Add(xKey)
                ' Each newly created key name is recorded once in Globals.AllMetaDataKeys.
                If Globals.AllMetaDataKeys.IndexOf(key) < 0 Then
                    Globals.AllMetaDataKeys.Add(key)
                End If
            Else
                xKey = keys(0)
            End If

            'only save data if original value has changed
            If xKey.Value <> KeyValue Then
                ' Reached only when the text differs. An unchanged value returns False, so callers
                ' skip the save and the event.
                xKey.Value = KeyValue
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' The base class returns the current time on every call.
        ''' </summary>
        Public Overridable ReadOnly Property ModifiedTime() As DateTime
            Get
                Return DateTime.Now
            End Get
        End Property

        ''' <summary>
        ''' Resolved in this order: the cached value, then the CREATIONDATEANDTIME metadata read as
        ''' six comma-separated integers (year, month, day, hour, minute, second). After that come
        ''' the folder's creation time, or the earliest creation time among the node's files, and
        ''' finally the current time. The result is cached until AddFile resets it.
        ''' </summary>
        Public Overridable Property CreatedTime() As DateTime
            Get
                Try
                    If MyCreatedTime > DateTime.MinValue Then
                        Return MyCreatedTime
                    End If

                    Dim ts = MetaDataValue(Stereotype & "_INFO", "CREATIONDATEANDTIME")
                    If Not String.IsNullOrEmpty(ts) Then
                        Try
                            ' The first five fields are read up to each comma, and the text after
                            ' the fifth comma is the seconds. Any parse failure leaves the cache
                            ' at MinValue, so the file-time fallbacks run.
                            Dim tv(4) As Integer
                            For i = 0 To 4
                                tv(i) = Integer.Parse(ts.Substring(0, ts.IndexOf(",")))
                                ts = ts.Substring(ts.IndexOf(",") + 1)
                            Next
                            MyCreatedTime = New DateTime(tv(0), tv(1), tv(2), tv(3), tv(4), Integer.Parse(ts))
                        Catch ex As Exception
                        End Try
                    End If

                    If MyCreatedTime = DateTime.MinValue Then
                        If IsFolder Then
                            MyCreatedTime = Directory.GetCreationTime(NodePath)
                        Else
                            ' MaxValue seeds the minimum search. It survives only when there are
                            ' no file names, and then the current time is used.
                            MyCreatedTime = DateTime.MaxValue
                            For Each g In AssociatedFiles
                                For Each p In g.Filenames
                                    Dim ct As DateTime = File.GetCreationTime(Path.Combine(NodePath, p.Filename))
                                    If ct < MyCreatedTime Then
                                        MyCreatedTime = ct
                                    End If
                                Next
                            Next
                            If MyCreatedTime = DateTime.MaxValue Then
                                MyCreatedTime = DateTime.Now
                            End If
                        End If
                    End If

                    Return MyCreatedTime
                Catch ex As Exception
                    ' Any other exception gives the current time without caching it.
                    Return DateTime.Now
                End Try

            End Get

            Set(ByVal value As DateTime)
                ' Writes through the MetaDataValue setter, so a changed value is saved to the
                ' metadata file at once. MyCreatedTime is not updated here, so the getter returns
                ' any value it had already cached.
                MetaDataValue(Stereotype & "_INFO", "CREATIONDATEANDTIME") = EclipseNodeType.GetMetaDataTimeFormat(value)
            End Set
        End Property

        ''' <summary>
        ''' A new empty list is returned on each call, so adding to it has no effect.
        ''' </summary>
        Public Overridable ReadOnly Property Children() As List(Of EclipseNodeBaseClass)
            Get
                Return New List(Of EclipseNodeBaseClass)
            End Get
        End Property

        Public ReadOnly Property Parent As EclipseNodeBaseClass
            Get
                Return MyParentNode
            End Get
        End Property

        ''' <summary>
        ''' Returns names, each followed by a semicolon: section names when Section is empty,
        ''' otherwise the key names of the first top-level section with that name. For example, keys
        ''' A and B give "A;B;". With no tree loaded, the result is "".
        ''' </summary>
        Public Function EnumMetaDataEntries(ByVal Section As String) As String
            Dim result As String = ""
            Try
                If String.IsNullOrEmpty(Section) Then
                    Dim answer = From e In MyMetaDataInformation.Elements(XName.Get("Section", "")) Select e
                    For Each item In answer
                        result += item.@NAME & ";"
                    Next
                    Return result
                End If

                Dim matchingSections = From e In MyMetaDataInformation.Elements(XName.Get("Section", "")) Where e.@NAME = Section Select e

                If matchingSections.Count >= 1 Then
                    Dim sectionKeys = From t In matchingSections(0).Elements(XName.Get("Key", "")) Select t
                    For Each item In sectionKeys
                        result += item.@NAME & ";"
                    Next
                End If

            Catch ex As Exception
            End Try
            Return result
        End Function

        Public Function FileDeleted(ByVal p As String) As Boolean
            Return False
        End Function

        Public Sub New(ByVal parentNode As EclipseNodeBaseClass)
            MyParentNode = parentNode
            Globals.NextID += 1
            MyID = Globals.NextID
        End Sub

        ''' <summary>
        ''' Orders first by stereotype, so nodes of different types group together. Nodes of the
        ''' same type are then ordered by the field named in this node's SortBy, with the operands
        ''' swapped when SortAscending is False to reverse the order. Ties on any field other than
        ''' the name are broken by name in ascending order, whatever the direction.
        ''' </summary>
        Public Function CompareTo(ByVal other As EclipseNodeBaseClass) As Integer Implements IComparable(Of EclipseNodeBaseClass).CompareTo

            If other.Stereotype <> Stereotype Then
                Return Stereotype.CompareTo(other.Stereotype)
            End If

            Dim first As EclipseNodeBaseClass
            Dim last As EclipseNodeBaseClass

            If MyEclipseNodeType.SortAscending Then
                first = Me
                last = other
            Else
                first = other
                last = Me
            End If

            Dim cmp As Integer = 0
            Select Case NodeType.SortBy
                Case NodeNameMetaDataKey
                    cmp = first.Name.CompareTo(last.Name)
                Case NodeFilesMetaDataKey
                    ' Sorting by files uses the same name order as sorting by name.
                    cmp = first.Name.CompareTo(last.Name)
                Case NodeCreatedMetaDataKey
                    cmp = first.CreatedTime.CompareTo(last.CreatedTime)
                Case NodeModifiedMetaDataKey
                    cmp = first.ModifiedTime.CompareTo(last.ModifiedTime)
                Case "SEARCHEDDATA"
                    ' SEARCHEDDATA compares found values at SortByIndex, and a node with too few
                    ' found values supplies "".
                    cmp = first.FoundValue(NodeType.SortByIndex).CompareTo(last.FoundValue(NodeType.SortByIndex))
                Case Else
                    ' Any other SortBy names a metadata key, with SortByIndex appended unless it
                    ' is 0. For example, SortBy "KEY" with index 2 compares key "KEY2", while
                    ' index 0 compares "KEY".
                    Dim f As String = (If(first.NodeType.SortByIndex = 0, "", first.NodeType.SortByIndex.ToString))
                    Dim s As String = (If(last.NodeType.SortByIndex = 0, "", last.NodeType.SortByIndex.ToString))
                    cmp = first.MetaDataValue("", first.NodeType.SortBy & f).CompareTo(last.MetaDataValue("", last.NodeType.SortBy & s))
            End Select
            ' For a name sort, a tie stays 0.
            If (cmp = 0) AndAlso (Not (NodeType.SortBy = NodeNameMetaDataKey)) Then
                cmp = Name.CompareTo(other.Name)
            End If
            Return cmp

        End Function

        ''' <summary>
        ''' A node with no parent is never saved. An optional node type replaces the current one
        ''' first, and a missing tree is seeded from the type's defaults. The tree is written as
        ''' [section] lines, each followed by name=value lines, skipping keys with no name. The
        ''' written file is then attached to this node.
        ''' </summary>
        Public Sub SaveMetaDataFile(ByVal filename As String, Optional nodeType As EclipseNodeType = Nothing)
            If Not Parent Is Nothing Then
                Try
                    If Not nodeType Is Nothing Then
                        MyEclipseNodeType = nodeType
                    End If
                    If MyMetaDataInformation Is Nothing Then
                        'Load MetaData defaults
                        MyMetaDataInformation = MyEclipseNodeType.GetDefaultMetaData()
                    End If

                    ' When the creation key is absent, it is set to the earlier of CreatedTime and
                    ' ModifiedTime if the file exists, otherwise to now. Setting CreatedTime goes
                    ' through the MetaDataValue setter, which saves the file and raises the edit
                    ' event before this method writes the file again.
                    If (From p In MyMetaDataInformation.Descendants(XName.Get("Key", "")) Where p.@NAME = "CREATIONDATEANDTIME" Select p).Count = 0 Then
                        If IO.File.Exists(filename) Then
                            Dim ctIn = CreatedTime
                            Dim ctOut As DateTime = ModifiedTime
                            CreatedTime = If(ctIn < ctOut, ctIn, ctOut)
                        Else
                            CreatedTime = DateTime.Now
                        End If
                    End If

                    ' CreateText overwrites any existing file at this path.
                    Dim sw As StreamWriter = IO.File.CreateText(filename)
                    For Each xsect In MyMetaDataInformation.Elements
                        sw.WriteLine("[" & xsect.@NAME & "]")
                        For Each xkey In xsect.Elements
                            If Not String.IsNullOrEmpty(xkey.@NAME) Then
                                sw.WriteLine(xkey.@NAME & "=" & xkey.Value)
                            End If
                        Next
                    Next
                    sw.Close()
                    ' Attaching the file lets MetaDataFilePath return its path from then on.
                    AddFile(filename)
                Catch ex As Exception
                    ' The edit is not saved, so the user is told.
                    MessageBox.Show("Error: " & ex.Message, "Save Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Resets the tree to the type's defaults. Then, if the metadata file exists, each
        ''' key=value line is laid over it under the most recent [section] header through
        ''' SetMetaDataValue, so file values win and code mapping applies. Keys that appear before
        ''' any header have section "", which SetMetaDataValue maps to Stereotype_INFO.
        ''' </summary>
        Public Sub ReadMetaData()
            Dim bufferSize As Integer = 1024
            Dim buffer As String
            buffer = New String(" "c, bufferSize)
            Dim sr As StreamReader = Nothing
            MyMetaDataInformation = MyEclipseNodeType.GetDefaultMetaData()
            Try



                If Not IO.File.Exists(MetaDataFilePath) Then
                    Return
                End If

                ' Opening is tried up to 10 times, 10 ms apart. If every attempt fails, sr stays
                ' Nothing and the first ReadLine throws into the outer Catch, leaving only the
                ' defaults.
                Dim retries = 10
                While retries > 0
                    Try
                        sr = IO.File.OpenText(MetaDataFilePath)
                        Exit While
                    Catch ex As Exception
                        Thread.Sleep(10)
                        retries -= 1
                    End Try
                End While

                Globals.MetaDataReadCount += 1
                Dim sectionName = ""
                Dim key = ""
                Dim value = ""
                Dim line As String
                Do
                    line = sr.ReadLine
                    If line Is Nothing Then
                        Exit Do
                    End If
                    ' A section header is a line that starts with "[" and holds a "]". The name is
                    ' the trimmed text between the first "[" and the next "]".
                    If line.TrimStart().StartsWith("[") AndAlso (line.IndexOf("]") > 0) Then
                        line = line.Substring(line.IndexOf("[") + 1)
                        line = line.Substring(0, line.IndexOf("]"))
                        line = line.Trim
                        sectionName = line
                    ElseIf (line.IndexOf("=") >= 0) Then
                        ' Only the first "=" splits the line, so values may contain "="
                        ' themselves. For example, "A=B=C" gives key A and value B=C.
                        key = line.Substring(0, line.IndexOf("="))
                        value = line.Substring(line.IndexOf("=") + 1)
                        ' A value containing this character is re-read for the same section and
                        ' key through GetPrivateProfileString into the 1024-character buffer, and
                        ' the returned length trims the buffer.
                        If (value.Contains("�")) Then
                            Dim returnsize = GetPrivateProfileString(sectionName, key, "", buffer, bufferSize, MetaDataFilePath)
                            value = buffer.Substring(0, returnsize)
                        End If
                        key = key.Trim
                        value = value.Trim
                        ' SetMetaDataValue skips absent computed keys, so file values that match a
                        ' default code are not added to the tree either.
                        SetMetaDataValue(sectionName, key, value)
                    End If
                Loop

            Catch ex As Exception
            Finally
                ' The reader is closed after an error too, so the file is not kept open.
                If sr IsNot Nothing Then sr.Close()
            End Try

        End Sub

        ''' <summary>
        ''' Searches this subtree, children first, for a node other than notThisNode that holds a
        ''' file at filePath. Full paths are compared case-insensitively. The files of notThisNode
        ''' itself are ignored, but its children are still searched.
        ''' </summary>
        Protected Function IsFileAssociatedWithAnotherNode(ByVal filePath As String, ByVal notThisNode As EclipseNodeBaseClass) As Boolean
            For Each Child In Children
                If Child.IsFileAssociatedWithAnotherNode(filePath, notThisNode) Then
                    Return True
                End If
            Next
            If Me Is notThisNode Then
                Return False
            End If
            For Each g In MyEclipseFiles
                For Each f In g.Filenames
                    If Path.Combine(Path.GetDirectoryName(g.FilePath), f.Filename).ToLower = filePath.ToLower Then
                        Return True
                    End If
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Renames files in NodePath matching oldName.*, replacing only the part before the first
        ''' dot. For example, "old.x.y" becomes "new.x.y". A file is left alone if another node
        ''' under the parent owns it, if a folder node's own children own it, or if this node's
        ''' stereotype is ST_Session and its extension is in SubjectExtensionList.
        ''' </summary>
        Protected Sub RenameAssociatedFiles(ByVal oldName As String, ByVal newName As String)
            For Each foundFile In FastDirectorySearch.FastDirectoryEnumerator.EnumerateFiles(NodePath, oldName & ".*")
                If Not MyParentNode.IsFileAssociatedWithAnotherNode(foundFile.Path, Me) Then
                    If Not (IsFolder AndAlso IsFileAssociatedWithAnotherNode(foundFile.Path, Me)) Then
                        If Stereotype <> ST_Session OrElse Not SubjectExtensionList.Contains(Path.GetExtension(foundFile.Path).ToLower) Then
                            Dim elements = Path.GetFileName(foundFile.Path).Split("."c)
                            ' This exact, case-sensitive check keeps only files whose name before
                            ' the first dot equals oldName.
                            If elements(0) = oldName Then
                                elements(0) = newName
                                Dim newFilename As String = String.Join(".", elements)
                                File.Move(foundFile.Path, Path.Combine(Path.GetDirectoryName(foundFile.Path), newFilename))
                                Dim g = MyEclipseFiles.Find(Function(item) item.FindFile(foundFile.Name) IsNot Nothing)
                                If g IsNot Nothing Then
                                    g.FindFile(foundFile.Name).Rename(foundFile.Name, newFilename)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' The old .BACKUPS file is found through Name, so Name must still hold the old name
            ' when this runs.
            If IsFolder AndAlso MyParentNode IsNot Nothing Then
                'Find backup references
                Dim backupRef As String = Path.Combine(MyParentNode.NodePath, Name & ".BACKUPS")
                If File.Exists(backupRef) Then
                    File.Move(backupRef, Path.Combine(MyParentNode.NodePath, newName & ".BACKUPS"))
                End If
            End If
        End Sub

        Public ReadOnly Property AssociatedFiles() As List(Of EclipseFileGroup)
            Get
                Return MyEclipseFiles
            End Get
        End Property

        ''' <summary>
        ''' For each associated node type on this node's type, reads the comma-separated metadata
        ''' keys at the same index. Each key's value is used as a node name, and the parent is asked
        ''' for a child with that name and type. Resolved nodes are returned in order, and a node
        ''' without a parent has none.
        ''' </summary>
        Public ReadOnly Property AssociatedNodes() As List(Of EclipseNodeBaseClass)
            Get
                Dim FoundNodes As New List(Of EclipseNodeBaseClass)
                For i = 0 To MyEclipseNodeType.AssociatedNodes.Count - 1
                    If MyParentNode IsNot Nothing Then

                        ' AssociatedMetadataKeys must line up index by index with AssociatedNodes.
                        For Each Key In MyEclipseNodeType.AssociatedMetadataKeys(i).Split(","c)
                            Dim nodeName = MetaDataValue("", Key)
                            Dim cNode = MyParentNode.GetChildNodeWithNameAndType(nodeName, MyEclipseNodeType.AssociatedNodes(i))
                            If cNode IsNot Nothing Then
                                FoundNodes.Add(cNode)
                            End If
                        Next


                    End If
                Next
                Return FoundNodes
            End Get
        End Property

        ''' <summary>
        ''' Wraps the path in a new group and routes it through the overridable AddFile.
        ''' </summary>
        Protected Sub AddFile(ByVal filename As String)
            AddFile(New EclipseFileGroup(filename, Me))
        End Sub

        ''' <summary>
        ''' Accepts a type only when its folder requirement matches IsFolder and it is not the
        ''' unknown type. It then drops each file group whose file type belongs to another node
        ''' type, looping backwards so that RemoveAt does not skip entries.
        ''' </summary>
        Protected Function SetNodeType(ByVal nodeType As EclipseNodeType) As Boolean
            If (nodeType.HasFolder = IsFolder) AndAlso (Not nodeType Is NodeAndFileTypes.UnknownNodeType) Then
                MyEclipseNodeType = nodeType
                For i = MyEclipseFiles.Count - 1 To 0 Step -1
                    If MyEclipseFiles.Item(i).FileType.NodeType IsNot MyEclipseNodeType Then
                        MyEclipseFiles.RemoveAt(i)
                    End If
                Next
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Groups with no file type are ignored. Any other group takes this node as its parent and
        ''' clears the cached creation time. A metadata file sets the node type encoded in its name,
        ''' provided that type's folder flag matches. It replaces an older metadata group, or
        ''' returns early if the existing group is newer, and is added only if SetNodeType accepts
        ''' the type. Other files set the type only while it is still unknown, are kept only when
        ''' their type matches, and merge into an existing group of the same file type.
        ''' </summary>
        Friend Overridable Sub AddFile(ByVal f As EclipseFileGroup)
            If f.FileType IsNot Nothing Then
                MyCreatedTime = DateTime.MinValue
                f.ParentNode = Me
                ' Is compares the two Filename objects by reference, not by their text.
                Dim g = MyEclipseFiles.Find(Function(item As EclipseFileGroup) item.Filename Is f.Filename)
                If g Is Nothing Then
                    If f.FileType Is NodeAndFileTypes.MetaDataFileType Then
                        'special case if new file is a meta data file then it overrides all other data (CHECK Timestamp)
                        Dim nt = NodeAndFileTypes.GetTypeEncodedInFilename(f.FilePath)
                        If IsFolder = nt.HasFolder Then
                            g = MyEclipseFiles.Find(Function(item) item.FileType Is NodeAndFileTypes.MetaDataFileType)
                            If (g IsNot Nothing) Then
                                ' On equal write times, the new metadata file replaces the old
                                ' one.
                                If (File.GetLastWriteTime(g.FilePath) > File.GetLastWriteTime(f.FilePath)) Then
                                    Return
                                End If
                                MyEclipseFiles.Remove(g)
                            End If
                            If (SetNodeType(nt)) Then
                                MyEclipseFiles.Add(f)
                            End If
                        End If

                    Else

                        If MyEclipseNodeType Is NodeAndFileTypes.UnknownNodeType Then
                            SetNodeType(f.FileType.NodeType)
                        End If
                        If (f.FileType.NodeType Is MyEclipseNodeType) Then
                            Dim g2 = MyEclipseFiles.Find(Function(item) item.FileType Is f.FileType)
                            If Not (g2 Is Nothing) Then
                                g2.AddFile(f.Filename.Filename)
                            Else
                                MyEclipseFiles.Add(f)
                            End If
                        End If

                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' The base class never asks to be deleted.
        ''' </summary>
        Friend Overridable Function ShouldBeDeleted() As Boolean
            Return False
        End Function


    End Class


End Namespace
