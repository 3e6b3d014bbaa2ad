' View models for a search run over the node tree, and for the result rows and breadcrumb paths it
' shows. The container gets its column names from AddVariableDescriptions and its rows from
' AddSearchResults, which pairs each new child of its model node with one list of found values.
' ExportASCIIOrExcel turns those rows into a header-plus-rows table and sends it either to Excel
' or to a delimited text file. Each result row can build a breadcrumb of folder steps, chained by
' Parent from the node the search belongs to. Selecting a step walks that chain back to the tree,
' expanding and selecting the matching tree node.
Imports Microsoft.Win32
Imports System.io
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports System.Text
Imports System.Runtime
Imports System.Runtime.InteropServices.Marshal
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace EclipseBrowser
    ''' <summary>
    ''' Holds one search result set as a node of its own: IsVisibleInTree returns False,
    ''' ContainsSearchResults returns True, and the rows it shows live in MyListViewChildren.
    ''' </summary>
    Friend Class EclipseNodeSearchContainerViewModel
        Inherits EclipseNodeTreeViewModel

        ''' <summary>
        ''' Count of nodes searched, set from outside; FoundNodesCount is not stored but read from
        ''' the model node's children.
        ''' </summary>
        Private MySearchResultsCount As Integer = 0
        ''' <summary>
        ''' Column names for the found values; Nothing until AddVariableDescriptions runs, and
        ''' export needs it set.
        ''' </summary>
        Private MySearchVariables As List(Of String)
        Private MyDisplaySearchPath As Boolean = True

        Private MySQVM As SearchQueryViewModel

        Sub New(ByVal p As EclipseNodeViewModel, ByVal ecn As EclipseNodeSearchResultContainer, sqvm As SearchQueryViewModel)
            MyBase.New(p, ecn)
            MySQVM = sqvm
        End Sub

        Public Overrides ReadOnly Property IsVisibleInTree As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function GetEclipseNode() As EclipseNodeBaseClass
            Return MyEclipseNode
        End Function

        Public Overrides Property SearchedNodesCount() As Integer
            Get
                Return MySearchResultsCount
            End Get
            Set(ByVal value As Integer)
                MySearchResultsCount = value
                ' FoundNodesCount has no setter of its own, so its change is announced here with
                ' the searched count, and a bound display refreshes both figures together.
                RaisePropertyChanged("SearchedNodesCount")
                RaisePropertyChanged("FoundNodesCount")
            End Set
        End Property

        Public Overrides ReadOnly Property FoundNodesCount() As Integer
            Get
                Return MyEclipseNode.Children.Count
            End Get
        End Property

        Public ReadOnly Property SearchedVariables() As List(Of String)
            Get
                Return MySearchVariables
            End Get
        End Property

        Public Overrides ReadOnly Property ContainsSearchResults() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Property DisplaySearchPath() As Boolean
            Get
                Return MyDisplaySearchPath
            End Get
            Set(ByVal value As Boolean)
                MyDisplaySearchPath = value
            End Set
        End Property

        Public Sub AddVariableDescriptions(variables As List(Of String))
            'The search variables need to be remembered for the column headings in the XML view.
            MySearchVariables = variables
        End Sub

        ''' <summary>
        ''' Runs only when the model node already has exactly one child per value list and some of
        ''' those children are not yet wrapped. It then wraps children from the current row count
        ''' onward, pairing child J with foundValues(J). With 3 rows shown, 5 children and 5 value
        ''' lists, indexes 3 and 4 are added; with 5 children but 4 value lists, nothing is added.
        ''' Rows already present are never rebuilt.
        ''' </summary>
        Public Sub AddSearchResults(foundValues As List(Of List(Of Object)))
            'Adds what search results are available.  Only adds new ones.
            If MyEclipseNode.Children.Count = foundValues.Count AndAlso foundValues.Count > MyListViewChildren.Count Then
                For J As Integer = MyListViewChildren.Count To foundValues.Count - 1
                    MyListViewChildren.Add(New EclipseNodeSearchResultViewModel(Me, MyEclipseNode.Children(J), foundValues(J)))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds a string table whose row 0 is the header and whose rows 1..n mirror the list
        ''' rows. It then pushes the table into a new Excel workbook or writes it to a chosen .csv
        ''' or .txt file. Any exception, including a missing variable list, ends in an error message
        ''' box, and the Finally closes the text file whenever one was opened.
        ''' </summary>
        Public Sub ExportASCIIOrExcel(bExcelIsTrueASCIIFalse As Boolean)
            Dim ASCIIWriter As StreamWriter = Nothing
            Try
                ' VB array bounds are inclusive, so this gives one extra row for the header and
                ' one extra column for the path; 2 rows and 3 variables make a 3 by 4 table.
                Dim Values(MyListViewChildren.Count, MySearchVariables.Count) As String
                Values(0, 0) = "Path"
                For I As Integer = 1 To MySearchVariables.Count
                    Values(0, I) = MySearchVariables(I - 1)
                Next
                For I As Integer = 1 To MyListViewChildren.Count
                    ' Rows that are not list view models leave their table row as Nothing.
                    Dim ENSR As EclipseNodeListViewModel = TryCast(MyListViewChildren(I - 1), EclipseNodeListViewModel)
                    If ENSR IsNot Nothing Then
                        ' Folders are exported by their own path; other nodes get their name
                        ' appended to the path of their location.
                        Values(I, 0) = If(ENSR.IsFolder, ENSR.NodePath, IO.Path.Combine(ENSR.NodePath, ENSR.Name))
                        For J As Integer = 1 To MySearchVariables.Count
                            ' Value J-1 of the row fills column J, matching header column J; the
                            ' Object is converted to String on assignment.
                            Values(I, J) = ENSR.FoundValues(J - 1)
                        Next
                    End If
                Next

                If bExcelIsTrueASCIIFalse Then
                    Dim APP_Excel As New Excel.Application
                    Dim wb As Excel.Workbook = APP_Excel.Workbooks.Add(Type.Missing)
                    ' Leaves exactly one sheet, so the table lands on the first and only sheet.
                    While wb.Worksheets.Count > 1
                        wb.Worksheets(1).Delete()
                    End While
                    ' The range runs from cell (1,1) to the cell at (row count, column count),
                    ' which matches the array's size, so the whole 2-D array is written in one
                    ' assignment.
                    CType(wb.Worksheets(1), Excel.Worksheet).Range(APP_Excel.Cells(1, 1).address, APP_Excel.Cells(Values.GetLength(0), Values.GetLength(1)).address).Value = Values
                    ' Hands the workbook over to the user, leaving Excel open and visible.
                    APP_Excel.UserControl = True
                    APP_Excel.Visible = True
                Else
                    Dim SaveDialog As New Microsoft.Win32.SaveFileDialog
                    SaveDialog.AddExtension = True
                    SaveDialog.Filter = "Comma separated values files (*.csv)|*.csv|Tab separated ASCII files (*.txt)|*.txt"
                    ' The dialog starts in the node's folder and suggests the container's name as
                    ' the file name.
                    SaveDialog.InitialDirectory = NodePath
                    SaveDialog.FileName = Name
                    If SaveDialog.ShowDialog Then
                        ' The chosen extension, compared in lower case, decides the separator and
                        ' the number format for the whole file.
                        Dim bCSV As Boolean = IO.Path.GetExtension(SaveDialog.FileName).ToLower = FILETYPE_CSV
                        ASCIIWriter = File.CreateText(SaveDialog.FileName)
                        Dim D As Double
                        For I As Integer = 0 To Values.GetLength(0) - 1
                            Dim sLine As String = ""
                            For J As Integer = 0 To Values.GetLength(1) - 1
                                If Not String.IsNullOrEmpty(sLine) Then
                                    sLine += If(bCSV, ",", vbTab)
                                End If
                                ' Numbers are parsed with the current culture. CSV rewrites them
                                ' with the invariant culture, so the decimal separator is always a
                                ' point and can't clash with the comma. Tab text keeps the current
                                ' culture. An empty value gives an empty field, and CSV text is quoted
                                ' where it holds a comma, quote or line break.
                                If Double.TryParse(Values(I, J), D) Then
                                    sLine += If(bCSV, D.ToString(Globalization.NumberFormatInfo.InvariantInfo), D.ToString)
                                Else
                                    sLine += If(bCSV, CSVField(If(Values(I, J), "")), Values(I, J))
                                End If
                            Next
                            ASCIIWriter.WriteLine(sLine)
                        Next
                    End If
                End If
            Catch EX As Exception
                MessageBox.Show("Error: " + EX.Message, "Export Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Finally
                If ASCIIWriter IsNot Nothing Then ASCIIWriter.Close()
            End Try

        End Sub

        ''' <summary>
        ''' Each read returns a new command object; no state is kept between reads.
        ''' </summary>
        Public Overrides ReadOnly Property ExportASCIICommand As System.Windows.Input.ICommand
            Get
                Return New ExportASCIICommand
            End Get
        End Property

        Public Overrides ReadOnly Property ExportExcelCommand As System.Windows.Input.ICommand
            Get
                Return New ExportExcelCommand
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One step of a breadcrumb path. Parent is either the previous step or, for the first step,
    ''' the node the path hangs from; selecting a step uses that chain to find the matching node in
    ''' the tree.
    ''' </summary>
    Friend Class EclipseNodeSearchPathViewModel
        Inherits EclipseNodeViewModelBaseClass

        Private MyParent As EclipseNodeViewModelBaseClass

        Friend Sub New(parent As EclipseNodeViewModelBaseClass)
            MyBase.New(parent)
            MyParent = parent
        End Sub

        Friend Sub New(node As EclipseNodeBaseClass, parent As EclipseNodeViewModelBaseClass)
            MyBase.New(node)
            MyParent = parent
        End Sub

        Public Overrides Property IsSelected As Boolean
            Get
                Return MyBase.IsSelected
            End Get
            Set(value As Boolean)
                ' Only a selection request does anything; the value is not stored here, so the
                ' getter keeps reporting the base state.
                If value Then
                    'SetSelected
                    Dim Path As New List(Of EclipseNodeViewModelBaseClass)
                    Path.Add(Me)
                    Dim TreeParent As EclipseNodeViewModelBaseClass = MyParent
                    ' Climbs past earlier steps, inserting each at the front, so Path ends
                    ' root-first with this step last. The first ancestor that is not a step must
                    ' be a tree view model, as the DirectCast below requires.
                    While TypeOf TreeParent Is EclipseNodeSearchPathViewModel
                        Path.Insert(0, TreeParent)
                        TreeParent = DirectCast(TreeParent, EclipseNodeSearchPathViewModel).Parent
                    End While
                    Dim ENTVM As EclipseNodeTreeViewModel = DirectCast(TreeParent, EclipseNodeTreeViewModel)
                    ' From that tree node, each level is expanded and its tree children are
                    ' searched by Name for the next step; the walk stops at the first step with no
                    ' match. For steps A, B, C: the root is expanded and A found, A expanded and B
                    ' found, B expanded and C found, and C is then selected. If B is missing, A is
                    ' selected instead.
                    For J As Integer = 0 To Path.Count - 1
                        ENTVM.IsExpanded = True
                        Dim bFound As Boolean = False
                        For K As Integer = 0 To ENTVM.TreeViewChildren.Count - 1
                            If ENTVM.TreeViewChildren(K).Name = Path(J).Name Then
                                ' A matching child must itself be a tree view model, or this cast
                                ' throws.
                                ENTVM = DirectCast(ENTVM.TreeViewChildren(K), EclipseNodeTreeViewModel)
                                bFound = True
                                Exit For
                            End If
                        Next
                        If Not bFound Then Exit For
                    Next
                    ENTVM.IsSelected = True

                End If
            End Set
        End Property

        Public ReadOnly Property Parent As EclipseNodeViewModelBaseClass
            Get
                Return MyParent
            End Get
        End Property
    End Class

    Friend Class EclipseNodeListViewModel
        Inherits EclipseNodeViewModel

        Friend Sub New(parent As EclipseNodeViewModel, eclipseNode As EclipseNodeBaseClass)
            MyBase.new(parent, eclipseNode)
        End Sub

        ''' <summary>
        ''' Expands the parent in the tree, marks this row selected in the list, and asks the
        ''' current browser to open the node for editing by its stereotype and ID.
        ''' </summary>
        Public Overrides Sub Open()
            If MyParent IsNot Nothing Then MyParent.IsExpanded = True
            IsSelectedInList = True
            Globals.CurrentBrowser.RaiseEditNodeEvent(MyEclipseNode.Stereotype, MyEclipseNode.ID)
        End Sub

        ''' <summary>
        ''' Nothing here; search result rows override this with their stored values.
        ''' </summary>
        Public Overridable ReadOnly Property FoundValues() As List(Of Object)
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Builds a root-first chain of steps from the parent upward. It ends at the first node
        ''' whose stereotype is ST_EclipseDB, which is included, or at the top if none is met. Each
        ''' step uses the one-argument constructor, so its Parent is its own node.
        ''' </summary>
        Public ReadOnly Property PathToMarkedNodeRoot As ObservableCollection(Of EclipseNodeSearchPathViewModel)
            Get
                Dim Path As New ObservableCollection(Of EclipseNodeSearchPathViewModel)
                Dim Node As EclipseNodeViewModel = MyParent
                While Node IsNot Nothing
                    Path.Insert(0, New EclipseNodeSearchPathViewModel(Node))
                    If Node.Stereotype = ST_EclipseDB Then Exit While
                    Node = Node.Parent
                End While
                Return Path
            End Get
        End Property

    End Class

    Friend Class EclipseNodeSearchResultViewModel
        Inherits EclipseNodeListViewModel

        ''' <summary>
        ''' The values are stored on the model node, and FoundValues reads them back from there.
        ''' </summary>
        Friend Sub New(parent As EclipseNodeSearchContainerViewModel, eclipseNode As EclipseNodeBaseClass, foundValues As List(Of Object))
            MyBase.new(parent, eclipseNode)
            eclipseNode.FoundValues = foundValues
        End Sub

        Public Overrides ReadOnly Property FoundValues As List(Of Object)
            Get
                Return MyEclipseNode.FoundValues
            End Get
        End Property

        ''' <summary>
        ''' Collects the result's ancestors root-first, from the result node up to but not including
        ''' the node owned by the container's parent; the walk goes to the top if that node is never
        ''' met. Only folders become steps. The first step's Parent is the container's parent and
        ''' each later step's Parent is the step before it, which is the chain IsSelected climbs.
        ''' For a result C under folders A and B below that node, the steps are A then B, plus C if
        ''' it is itself a folder.
        ''' </summary>
        Public ReadOnly Property RelativeNodePath As ObservableCollection(Of EclipseNodeSearchPathViewModel)
            Get
                Dim currentNode As EclipseNodeBaseClass = MyEclipseNode
                Dim path As New List(Of EclipseNodeBaseClass)
                While currentNode IsNot Nothing AndAlso Not MyParent.Parent.IsMyEclipseNode(currentNode)
                    path.Insert(0, currentNode)
                    currentNode = currentNode.Parent
                End While
                Dim treeRelativeNodePath As New ObservableCollection(Of EclipseNodeSearchPathViewModel)
                Dim treePar As EclipseNodeViewModelBaseClass = MyParent.Parent
                For J As Integer = 0 To path.Count - 1
                    If path(J).IsFolder Then
                        treeRelativeNodePath.Add(New EclipseNodeSearchPathViewModel(path(J), treePar))
                        treePar = treeRelativeNodePath.Last
                    End If
                Next
                Return treeRelativeNodePath
            End Get
        End Property

    End Class

End Namespace
