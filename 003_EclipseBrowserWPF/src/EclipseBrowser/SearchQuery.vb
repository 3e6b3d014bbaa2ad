' Models a search query as a tree: a SearchQuery root holds SearchQueryEntry conditions, and each
' of these may hold further entries. Search folds their results left to right using each entry's
' AND/OR flag. An entry finds the node of its stereotype from the node under test and hands it to
' a FileTypeBase subclass that reads the variable, while a SearchQueryVariableTypeBase subclass
' compares it. The root only tests nodes of one computed type, and SearchChildren tells callers
' whether descending can help. Descriptions and values are gathered in the same pre-order walk, so
' the two lists line up index by index.
Namespace EclipseBrowser

    ''' <summary>
    ''' Holds one run of a query: the query, the container its hits go to, and counters and values
    ''' filled elsewhere. The constructor empties Results.Children, so starting a search discards
    ''' earlier hits, and r must not be Nothing.
    ''' </summary>
    Friend Class CurrentSearch
        Public Property Query As SearchQuery
        Public Property Results As EclipseNodeSearchResultContainer
        Public Property Values As New List(Of List(Of Object))
        Public Property NodeCount As Integer
        Public Property SearchCancelled As Boolean

        Sub New(q As SearchQuery, r As EclipseNodeSearchResultContainer)
            Me.Query = q
            Me.Results = r
            Me.NodeCount = 0
            Me.SearchCancelled = False
            Me.Results.Children.Clear()
        End Sub

        ''' <summary>
        ''' Builds a fresh list on each read; SearchQuery clears it and then appends one description
        ''' per entry in pre-order.
        ''' </summary>
        ReadOnly Property Variables As List(Of String)
            Get
                Dim vList = New List(Of String)
                Query.GetVariableDescriptions(vList)
                Return vList
            End Get
        End Property

    End Class

    Friend MustInherit Class SearchQueryBase
        Private MyChildren As New List(Of SearchQueryEntry)

        Sub AddChild(ByVal child As SearchQueryEntry)
            MyChildren.Add(child)
        End Sub

        ''' <summary>
        ''' The first child replaces the result of DoSearch, which is always True for
        ''' SearchQueryBase itself, and later children combine left to right with no precedence. An
        ''' AND child is searched only while the result is True, while an OR child is always
        ''' searched. With children A, B (AND) and C (OR): A False gives False, B is skipped, and C
        ''' True gives True, which is the same as (A And B) Or C.
        ''' </summary>
        Public Overridable Function Search(ByVal node As EclipseNodeBaseClass) As Boolean
            'technically, query result returns an OR condition...
            'so bResult = false, then 
            'first entry sets bResult to true or false, second entry just sets invidividual entries
            'could also work like an AND condition, so if first one is false, then not check any further...and vice versa
            Dim bResult = DoSearch(node)

            For Each child In MyChildren
                If ShouldInitialize(child) Then
                    bResult = child.Search(node)
                Else
                    If child.AndOperatorReturnsTrue Then
                        If bResult Then bResult = bResult And child.Search(node)
                    Else
                        bResult = bResult Or child.Search(node)
                    End If
                End If
            Next

            Return bResult
        End Function

        Protected Overridable Function DoSearch(ByVal node As EclipseNodeBaseClass) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Recursively folds the child types into a running type that starts from this entry's own
        ''' type. A child's type replaces the running type unless IsPassedNodeParentTypeOfThisNode
        ''' on the running type returns True for it. The root has no type of its own, so its result
        ''' is Nothing when no entry names a type.
        ''' </summary>
        Protected Overridable Function GetDeepestQueryType() As EclipseNodeType
            'get deepest of child types
            Dim t = Me.QueryEntryReturnNodeType
            For Each child In MyChildren
                Dim childResult = child.GetDeepestQueryType()
                ' Entries of no type are skipped.
                If childResult IsNot Nothing AndAlso (t Is Nothing OrElse Not t.IsPassedNodeParentTypeOfThisNode(childResult)) Then
                    t = childResult
                End If
            Next
            Return t
        End Function

        Protected Overridable ReadOnly Property QueryEntryReturnNodeType As EclipseNodeType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Only reached from the loop in Search, so the list is never empty when First is called;
        ''' entries override this to return False.
        ''' </summary>
        Protected Overridable Function ShouldInitialize(ByVal child As SearchQueryEntry) As Boolean
            Return child Is MyChildren.First
        End Function

        Public Overridable Sub GetVariableValues(ByRef valueList As List(Of Object))
            For Each child In MyChildren
                child.GetVariableValues(valueList)
            Next
        End Sub

        Public Overridable Sub GetVariableDescriptions(ByRef descList As List(Of String))
            For Each child In MyChildren
                child.GetVariableDescriptions(descList)
            Next
        End Sub


    End Class

    Friend Class SearchQueryEntry
        Inherits SearchQueryBase

        Dim MyAndOperatorIsTrue As Boolean
        Dim MyEntryQueryReturnType As EclipseNodeType
        Dim MyVariableType As SearchQueryVariableTypeBase
        Dim MyFileType As FileTypeBase
        Dim MyDescription As String

        ''' <summary>
        ''' Resolves the stereotype to a node type, then builds the comparison object from
        ''' variableType and the file reader from fileType. An unknown name of either kind throws,
        ''' so every constructed entry has both objects.
        ''' </summary>
        Sub New(ByVal AndIsTrue As Boolean, ByVal stereoType As String, ByVal variableName As String, ByVal variableComponent As Integer, ByVal variableType As String, ByVal fileType As String, ByVal unit As String, ByVal comparisonOperator As String, ByVal comparisonValue As String, ByVal cycleFunction As String, ByVal returnFunction As String, ByVal startEvent As String(), endEvent As String())
            'returnType=ProjekteDirectory, 
            'var=Variable.exec=...
            'component=0
            'variabletype = time series        could be string, date, number...
            'filetype = c3d/enf/mp
            'unit = volts, meters, whatever
            'comparisonoperator = =, <, >, <>, ...
            'comparisonvalue = values to be checked
            'timeSeriesFunction = min, max, mean, ... + cycle type??? + 
            MyAndOperatorIsTrue = AndIsTrue
            ' Find yields Nothing when no node type has this stereotype, which makes DoSearch walk
            ' up the parents instead of looking up one type.
            MyEntryQueryReturnType = NodeAndFileTypes.EclipseNodeTypes.Find(Function(item As EclipseNodeType) item.Stereotype = stereoType)

            Select Case variableType
                Case TYPENAME_TEXT
                    MyVariableType = New SearchQueryVariableTypeString(comparisonOperator, comparisonValue)
                Case TYPENAME_NUMBER
                    MyVariableType = New SearchQueryVariableTypeNumber(comparisonOperator, comparisonValue, unit)
                Case TYPENAME_DATETIME
                    MyVariableType = New SearchQueryVariableTypeDate(comparisonOperator, comparisonValue)
                Case TYPENAME_TIMESERIES
                    MyVariableType = New SearchQueryVariableTypeTimeSeries(comparisonOperator, comparisonValue, unit, cycleFunction, returnFunction)
                Case Else
                    Throw New Exception("Unknown variable type """ & variableType & """ in Search Query!")
            End Select

            Select Case fileType
                Case FILETYPE_C3D
                    MyFileType = New FileTypeC3D(variableName, variableComponent, startEvent, endEvent)
                Case FILETYPE_ENF
                    MyFileType = New FileTypeENF(variableName)
                Case FILETYPE_MP
                    MyFileType = New FileTypeMP(variableName)
                Case Else
                    Throw New Exception("Unknown file type """ & fileType & """ in Search Query!")
            End Select

            ' The component is shown only when it is 1 or more: "Force" with component 2 becomes
            ' "Force(2)", and with component 0 it stays "Force".
            MyDescription = variableName & If(variableComponent >= 1, "(" & variableComponent.ToString & ")", "")
        End Sub

        ''' <summary>
        ''' When GetNodeOfType returns Nothing, the entry fails without reading any file. An entry
        ''' of no type (STEREOTYPE="ALL") is checked on the node and then on each parent in turn.
        ''' </summary>
        Protected Overrides Function DoSearch(node As EclipseNodeBaseClass) As Boolean
            If MyEntryQueryReturnType Is Nothing Then
                Do While node IsNot Nothing
                    ' Stops at the first node up the chain whose file matches; reaching the root's
                    ' Nothing parent means there is no match.
                    If MyFileType.Search(node, MyVariableType) Then Return True
                    node = node.Parent
                Loop
                Return False
            End If
            Dim n = node.GetNodeOfType(MyEntryQueryReturnType)

            If n IsNot Nothing AndAlso MyFileType.Search(n, MyVariableType) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Adds its own description before its children's, matching the order GetVariableValues
        ''' uses for values.
        ''' </summary>
        Public Overrides Sub GetVariableDescriptions(ByRef descList As List(Of String))
            descList.Add(MyDescription)
            MyBase.GetVariableDescriptions(descList)
        End Sub

        ''' <summary>
        ''' Adds MyLastComparisonValue from this entry's comparison object, in the same pre-order as
        ''' the descriptions.
        ''' </summary>
        Public Overrides Sub GetVariableValues(ByRef valueList As List(Of Object))
            valueList.Add(MyVariableType.MyLastComparisonValue)
            MyBase.GetVariableValues(valueList)
        End Sub

        ReadOnly Property AndOperatorReturnsTrue As Boolean
            Get
                Return MyAndOperatorIsTrue
            End Get
        End Property

        Protected Overrides ReadOnly Property QueryEntryReturnNodeType As EclipseNodeType
            Get
                Return MyEntryQueryReturnType
            End Get
        End Property

        ''' <summary>
        ''' Children of an entry never replace the entry's own DoSearch result; each one is ANDed or
        ''' ORed onto it.
        ''' </summary>
        Protected Overrides Function ShouldInitialize(child As SearchQueryEntry) As Boolean
            Return False
        End Function

    End Class

    Friend Class SearchQuery
        Inherits SearchQueryBase

        Dim MyReturnType As EclipseNodeType

        Sub New(ByVal returnType As EclipseNodeType)
            MyReturnType = returnType
        End Sub

        ReadOnly Property ReturnType As EclipseNodeType
            Get
                Return MyReturnType
            End Get
        End Property

        ''' <summary>
        ''' Set on the first Search and kept afterwards, so entries added later do not change it.
        ''' </summary>
        Dim MyDeepestType As EclipseNodeType = Nothing


        ''' <summary>
        ''' Only nodes whose NodeType is the same object as the chosen type are evaluated, and all
        ''' others fail at once. The chosen type is switched to the return type when
        ''' MyReturnType.IsPassedNodeParentTypeOfThisNode holds for the deepest entry type.
        ''' </summary>
        Public Overrides Function Search(ByVal node As EclipseNodeBaseClass) As Boolean
            'if node is of same type or a parent type (=higher, closer to Model) from other return type than we don't need to do anything
            If MyDeepestType Is Nothing Then
                ' With no entry of a type, the return type is used.
                MyDeepestType = If(GetDeepestQueryType(), MyReturnType)
            End If
            If MyReturnType.IsPassedNodeParentTypeOfThisNode(MyDeepestType) Then
                MyDeepestType = MyReturnType
            End If
            If MyDeepestType Is node.NodeType Then
                Return MyBase.Search(node)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Clears the list first so a reused list holds only this query's descriptions; the root
        ''' adds none of its own.
        ''' </summary>
        Public Overrides Sub GetVariableDescriptions(ByRef descList As List(Of String))
            descList.Clear()
            MyBase.GetVariableDescriptions(descList)
        End Sub

        Public Overrides Sub GetVariableValues(ByRef valueList As List(Of Object))
            valueList.Clear()
            MyBase.GetVariableValues(valueList)
        End Sub

        ''' <summary>
        ''' Descends when the node's type passes IsPassedNodeParentTypeOfThisNode against either the
        ''' deepest entry type (or the return type when there is none) or the return type. The
        ''' deepest type is recomputed on each call rather than read from MyDeepestType.
        ''' </summary>
        Public Function SearchChildren(ByVal node As EclipseNodeBaseClass) As Boolean
            'only check children if either the highest in value for the searchquery or for the node itself...
            'if not, no children can (or need to be!) tested
            Return If(GetDeepestQueryType(), MyReturnType).IsPassedNodeParentTypeOfThisNode(node.NodeType) OrElse MyReturnType.IsPassedNodeParentTypeOfThisNode(node.NodeType)
        End Function
    End Class

    Friend MustInherit Class FileTypeBase
        Protected MyVariableName As String

        MustOverride Function Search(node As EclipseNodeBaseClass, variable As SearchQueryVariableTypeBase) As Boolean

        Public Sub New(variableName As String)
            MyVariableName = variableName
        End Sub

        ''' <summary>
        ''' With bGetValueFromFilename, the value is the file name stripped of every extension, so
        ''' data\trial.run.c3d gives trial.run and then trial. Otherwise it returns the text after
        ''' the first '=' on the first line that starts exactly, with case counted, with the
        ''' variable name followed after spaces by '='. "Speed = 12" matches "Speed", but "SpeedMax
        ''' = 3" does not. When no line matches, the result is an empty string.
        ''' </summary>
        Protected Function GetValueFromFile(filename As String, bGetValueFromFilename As Boolean) As String
            If bGetValueFromFilename Then
                Dim nameOnly As String = filename
                While Not String.IsNullOrEmpty(IO.Path.GetExtension(nameOnly)) : nameOnly = System.IO.Path.GetFileNameWithoutExtension(nameOnly) : End While
                Return nameOnly
            Else
                ' Reads the whole file on each call; a missing or unreadable file throws to the
                ' caller.
                Dim line As String = Array.Find(IO.File.ReadAllLines(filename), Function(item) item.Length > MyVariableName.Length AndAlso item.Substring(0, MyVariableName.Length) = MyVariableName AndAlso item.Substring(MyVariableName.Length).Trim.StartsWith("="))
                If Not String.IsNullOrEmpty(line) Then
                    Dim result As String = line.Substring(line.IndexOf("="c) + 1).Trim
                    ' Six comma-separated fields are taken as year, month, day, hour, minute and
                    ' second and returned in the current culture's short date and time format; a
                    ' non-numeric or out-of-range field throws.
                    If result.Split(",").Length = 6 Then
                        Dim datearray = result.Split(",")
                        Dim t As Date = New Date(datearray(0), datearray(1), datearray(2), datearray(3), datearray(4), datearray(5))
                        Return t.ToShortDateString & " " & t.ToShortTimeString()
                    Else
                        Return result
                    End If
                Else
                    Return ""
                End If
            End If
        End Function
    End Class


End Namespace
