' Wraps XML elements that describe file types and their tags, and pairs each filename with its
' group's file type to derive a display name, an extension and a tag. The wrappers read their
' element's attributes on every access instead of caching them. An edit made through one wrapper,
' such as setting a tag's Desc, is therefore seen by every other wrapper of the same element.
' EclipseFilename takes the second-to-last dot segment of its name and looks it up through the
' group's FileType indexer. That tag is used both for sorting and for ToString.
Namespace EclipseBrowser
Friend Class EclipseFileTag
  Private MyXE As XElement
  Private MyParent As EclipseFileType

  Public Sub New(ByVal parent As EclipseFileType, ByVal xe As XElement)
    MyParent = parent
    MyXE = xe
  End Sub

  Public ReadOnly Property Tag As String
    Get
      Return MyXE.@Tag
    End Get
  End Property

  Public Property Desc As String
    Get
      Return MyXE.@Desc
    End Get
    Set(value As String)
      ' Writes straight into the shared XElement, so another EclipseFileTag built over the same
      ' element later reads the new Desc.
      MyXE.@Desc = value
    End Set
  End Property
End Class

Friend Class EclipseFileType
  Private MyXE As XElement

  Public ReadOnly Property Tags As EclipseFileTag()
    Get
      Dim allXE As IEnumerable(Of XElement)
      allXE = MyXE.Elements("Tag")

      ' Builds fresh wrappers on each call. An element with no Tag children gives Count 0 and an
      ' empty array with upper bound -1.
      Dim retVal(allXE.Count - 1) As EclipseFileTag
      For ndx As Integer = 0 To allXE.Count - 1
        retVal(ndx) = New EclipseFileTag(Me, allXE(ndx))
      Next
      Return retVal
    End Get
  End Property
  Default Public ReadOnly Property Tag(ByVal tagString As String) As EclipseFileTag
    Get
      Dim allXE As IEnumerable(Of XElement)
      allXE = From xe In MyXE.Elements("Tag") Where xe.@Tag = tagString

      ' A tag string that matches no Tag element, or matches more than one, yields Nothing rather
      ' than picking one.
      If allXE.Count = 1 Then
        Return New EclipseFileTag(Me, allXE(0))
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property FileType As String
    Get
      Return Globals.GetString(MyXE.@Type, "")
    End Get
  End Property

  Public ReadOnly Property NodeType As EclipseNodeType
    Get
      ' Matches the NodeType attribute against each node type's Stereotype, not its NodeType. Find
      ' gives Nothing when none matches.
      Return NodeAndFileTypes.EclipseNodeTypes.Find(Function(item) item.Stereotype = Globals.GetString(MyXE.@NodeType, ""))
    End Get
  End Property

  Public ReadOnly Property Extensions As String()
    Get
      ' split() called with a null string will return a single empty string: { "" }
      Return Globals.GetString(MyXE.@Ext, "").Split(",")
    End Get
  End Property

  Public ReadOnly Property FileImage As EclipseFileImage
    Get
      ' Looks up the ImageName attribute by image Name. The result is Nothing when no loaded image
      ' has that name.
      Return NodeAndFileTypes.EclipseFileImages.Find(Function(item) item.Name = MyXE.@ImageName)
    End Get
  End Property

  Public ReadOnly Property ShowModifiedTime As Boolean
    Get
      Return Globals.GetBoolean(MyXE.@ShowModifiedTime, False)
    End Get
  End Property

  Public Sub New(ByVal xe As XElement)
    MyXE = xe
  End Sub

  ' Check if a specific extension is in this file def's list
  ' of extensions, but ignore all case differences
  Public Function HasExtension(ByVal ext As String) As Boolean
    Dim itemInList As String

    For Each itemInList In Extensions
      ' Compares lower-cased strings, so "TXT" matches an Ext entry "txt". Entries are not
      ' trimmed, so an Ext of "a, b" holds " b", which never matches "b". ext must not be Nothing.
      If ext.ToLower = itemInList.ToLower Then
        Return True
      End If
    Next

    Return False
  End Function

End Class

' Represents one item in the EclipseFileGroup list of filenames
Friend Class EclipseFilename
  Implements IComparable(Of EclipseFilename)

  Private MyFilename As String
  Private MyParentGroup As EclipseFileGroup

  Public Sub New(ByVal filename As String, ByVal group As EclipseFileGroup)
    MyFilename = filename
    MyParentGroup = group
  End Sub

  Public ReadOnly Property Filename As String
    Get
      Return MyFilename
    End Get
  End Property

  Public Sub Rename(ByVal oldName As String, ByVal newName As String)
    ' The caller must pass the current name exactly, so a stale oldName cannot rename a different
    ' entry.
    If MyFilename <> oldName Then
      Throw New Exception("ERROR IN EclipseFilename.Rename(). Old name """ & MyFilename & """ does not match """ & oldName & """")
    End If

    MyFilename = newName

  End Sub

  Public ReadOnly Property Name As String
    Get
      ' May be some non-alpha-numeric characters to get a clean file name for the metadata or contact lists
      Dim nameAry() As String
      ' This is a reference comparison, so only the single MetaDataFileType instance takes this
      ' branch.
      If MyParentGroup.FileType Is NodeAndFileTypes.MetaDataFileType Then
        ' *.LIC.EX.META format, remove the .EX.META ending for the Name
        nameAry = MyFilename.Split(".")
        If nameAry.Length >= 3 Then
          ' "abc.lic.ex.meta" splits into 4 parts, and dropping the last two leaves "abc.lic". A
          ' name with fewer than 3 parts falls through to the general rule.
          ReDim Preserve nameAry(nameAry.Length - 3)
          Return String.Join(".", nameAry)
        End If
      End If

      ' Keeps only the text before the first dot, so "report.v2.txt" gives "report".
      Return MyFilename.Split(".")(0)
    End Get
  End Property

  Public ReadOnly Property Ext As String
    Get
      ' The result includes the leading dot, as in ".txt", and is empty when the name has no
      ' extension.
      Return System.IO.Path.GetExtension(MyFilename).ToLower
    End Get
  End Property

  Public ReadOnly Property Tag As EclipseFileTag
    Get
      Dim itemAry() As String        ' Checks for unusual *.EX.* items at the end of the filename
      Dim tagString As String
      itemAry = MyFilename.Split(".")
      ' With three or more segments the tag is the second-to-last one, so "plan.ex.doc" looks up
      ' "ex". Shorter names look up an empty tag string.
      tagString = If(itemAry.Length >= 3, itemAry(itemAry.Length - 2), "")
      Return MyParentGroup.FileType.Tag(tagString)
    End Get
  End Property

  Public Function CompareTo(other As EclipseFilename) As Integer Implements IComparable(Of EclipseFilename).CompareTo
    Dim str1 As String
    Dim str2 As String
    str1 = Me.Filename
    str2 = other.Filename

    ' A tagged file sorts by its tag string instead of its filename, so files that share a tag
    ' sort next to each other. Tag is re-derived on every access.
    If Me.Tag IsNot Nothing Then str1 = Me.Tag.Tag
    If other.Tag IsNot Nothing Then str2 = other.Tag.Tag

    Return String.Compare(str1, str2)
  End Function

  Public Overrides Function ToString() As String
    ' "plan.ex.doc" with a tag whose Desc is "draft" gives "plan.ex.doc (draft)".
    Return Filename & If(Tag IsNot Nothing, " (" & Tag.Desc & ")", "")
  End Function
End Class

End Namespace
