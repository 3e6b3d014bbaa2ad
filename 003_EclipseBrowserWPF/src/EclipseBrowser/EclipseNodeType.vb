' Holds the settings for one kind of tree node, read from an XML element's attributes with
' defaults for any that are missing. The constructor resolves parent and associated types by
' Stereotype against NodeAndFileTypes.EclipseNodeTypes. A type that is not yet in that list is
' silently left out, so node types must be loaded in dependency order. The SortBy setter doubles
' as a direction toggle: setting the same key again flips SortAscending.
' IsPassedNodeParentTypeOfThisNode then walks the resolved links to test ancestry.
Namespace EclipseBrowser
<DebuggerDisplay("Type = {NodeType}")> _
Friend Class EclipseNodeType


  Public Property NodeType As String
  Public Property Stereotype As String
  Public Property UserCanCreate As Boolean
  Public Property CanBeActiveNode As Boolean
  Public Property CanExpand As Boolean
  Public Property HierarchicalParents As List(Of EclipseNodeType)
  Public Property AssociatedNodes As List(Of EclipseNodeType)
  Public Property AssociatedMetadataKeys As List(Of String)
  Public Property OpensInHostApplication As EclipseHostApplication
  Public Property ImageName As String
  Public Property HasFolder As Boolean
  Public Property Colour As System.Windows.Media.Color
  Public Property SortAscending As Boolean

  Private MySortBy As String
  Private MySortByIndex As Integer

  Public Property SortBy As String
    Get
      Return MySortBy
    End Get
    Set(ByVal value As String)
      ' When the value equals the current key, the only effect is to toggle the sort direction.
      If value <> MySortBy = True Then

        ' Nothing or an empty value clears the key but leaves the index and the direction
        ' unchanged.
        If String.IsNullOrEmpty(value) = True Then
          MySortBy = ""
          Exit Property
        End If

        Dim index As String = ""

        ' Check if there is an index already present on the end
        Do While Char.IsDigit(value.Last)
          ' Trailing digits are peeled off into an index, so "PRICE12" becomes key "PRICE" with
          ' index 12.
          index = value.Last & index
          value = value.Substring(0, value.Length - 1)
        Loop

        ' The key is compared again after stripping, so setting "PRICE2" while the key is "PRICE"
        ' toggles the direction and updates the index to 2.
        If value <> MySortBy = True Then
          ' This is a new SortBy, use default ascending type
          MySortBy = value
        Else
          ' Reverse sort direction if same element pressed
          SortAscending = Not SortAscending
        End If

        If index.Length > 0 = True Then
          MySortByIndex = Integer.Parse(index)
        Else
          MySortByIndex = 0
        End If
      Else
        ' Reverse sort direction if same element pressed
        SortAscending = Not SortAscending
      End If
    End Set
  End Property

  Public ReadOnly Property SortByIndex As Integer
    Get
      Return MySortByIndex
    End Get
  End Property

  Public Sub New(ByVal xe As XElement)
    HierarchicalParents = New List(Of EclipseNodeType)
    AssociatedNodes = New List(Of EclipseNodeType)
    AssociatedMetadataKeys = New List(Of String)
    OpensInHostApplication = Nothing

    MySortBy = ""
    MySortByIndex = 0

    NodeType = Globals.GetString(xe.@Type, "")
    Stereotype = Globals.GetString(xe.@Stereotype, "")
    UserCanCreate = Globals.GetBoolean(xe.@UserCanCreate, False)
    CanBeActiveNode = Globals.GetBoolean(xe.@CanBeActiveNode, True)
    ImageName = Globals.GetString(xe.@Image, "")
    HasFolder = Globals.GetBoolean(xe.@HasFolder, False)
    ' A missing Colour attribute falls back to the space-separated string "255 255 255".
    Colour = NodeAndFileTypes.ConvertSpaceSeparatedColourToColor(Globals.GetString(xe.@Colour, "255 255 255"))
    SortBy = Globals.GetString(xe.@SortBy, NodeNameMetaDataKey)
    ' Assigned after SortBy so the XML decides the direction even when the setter toggled it. An
    ' empty SortBy equals the initial "" and flips the direction.
    SortAscending = Globals.GetBoolean(xe.@SortAscending, True)
    CanExpand = Globals.GetBoolean(xe.@CanExpand, True)

    OpensInHostApplication = NodeAndFileTypes.EclipseHostApplications.Find((Function(item) item.Name = Globals.GetString(xe.@OpensInHostApplication, "")))

    ' Any exception here ends the constructor. Lists keep whatever entries were already added, and
    ' the scalar properties above are already set.
    Try
      Dim S As String
      S = Globals.GetString(xe.@HierarchicalParents, "")
      If String.IsNullOrEmpty(S) = False Then
        Dim A() As String
        A = S.Split(",")

        For Each S In A
          S = S.Trim()
          Dim foundType As EclipseNodeType
          ' Each name is trimmed and matched by Stereotype. Unknown names, and types not yet
          ' registered, are skipped.
          foundType = NodeAndFileTypes.EclipseNodeTypes.Find(Function(item) item.Stereotype = S)
          If foundType IsNot Nothing Then HierarchicalParents.Add(foundType)
        Next
      End If

      S = Globals.GetString(xe.@AssociatedNodes, "")
      If String.IsNullOrEmpty(S) = False Then
        Dim A() As String
        A = S.Split(",")

        For Each S In A
          S = S.Trim()
          Dim foundType As EclipseNodeType
          ' Same resolution as HierarchicalParents: trimmed, matched by Stereotype, unmatched
          ' names dropped.
          foundType = NodeAndFileTypes.EclipseNodeTypes.Find(Function(item) item.Stereotype = S)
          If foundType IsNot Nothing Then AssociatedNodes.Add(foundType)
        Next
      End If

      S = Globals.GetString(xe.@AssociatedMetadataKeys, "")
      If String.IsNullOrEmpty(S) = False Then
        Dim A() As String
        A = S.Split(",")

        For Each _str As String In A
          _str = _str.Trim()

          ' Check for empty strings (e.g. "ACCT," will generate a 2nd empty value)
          If String.IsNullOrEmpty(_str) = True Then Continue For

          AssociatedMetadataKeys.Add(_str)
        Next
      End If

    Catch ex As Exception
      Exit Sub
    End Try


  End Sub

  Public Function GetDefaultMetaData() As XElement
    Dim meta As XElement

    meta = <MetaData/>

    ' Builds a two-section skeleton: a "Node Information" section whose TYPE key holds the
    ' Stereotype, and an empty section named Stereotype plus "_INFO".
    meta.Add(<Section NAME="Node Information">
               <Key NAME="TYPE"><%= Stereotype %></Key>
             </Section>)

    meta.Add(<Section NAME=<%= Stereotype & "_INFO" %>>
               <%= "" %>
             </Section>)

    ' Returns a deep copy made by the XElement copy constructor.
    Return New XElement(meta)
  End Function

  Public Shared Function GetMetaDataTimeFormat(ByVal t As Date) As String
    Dim S(5) As String

    S(0) = t.Year.ToString
    S(1) = t.Month.ToString
    S(2) = t.Day.ToString
    S(3) = t.Hour.ToString
    S(4) = t.Minute.ToString
    S(5) = t.Second.ToString

    ' Parts are not zero-padded, so a time of 9:05:03 contributes "9,5,3" to the joined result.
    Return String.Join(",", S)
  End Function

  Public Function IsPassedNodeParentTypeOfThisNode(ByVal candidateType As EclipseNodeType) As Boolean
    ' Direct associations are checked first, by reference identity.
    For Each _type As EclipseNodeType In AssociatedNodes
      If _type Is candidateType Then Return True
    Next

    For Each _type As EclipseNodeType In HierarchicalParents
      ' The recursion climbs through each parent's own links, so grandparents, and types
      ' associated with any parent, also count as a match.
      If _type Is candidateType OrElse _type.IsPassedNodeParentTypeOfThisNode(candidateType) Then
        Return True
      End If
    Next

    Return False
  End Function
End Class
End Namespace
