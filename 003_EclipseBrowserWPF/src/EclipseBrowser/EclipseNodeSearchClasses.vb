' Decides whether a browser node matches one search condition. A file-type searcher finds the
' node's first associated file with the right extension, extracts a value, and hands it to a query
' variable's IsMatch. Query variables parse their operator and comparison value when they are
' constructed and throw on bad input, so a broken query fails before any node is searched. For C3D
' trajectories the value is a List(Of Single()) holding one array per event cycle.
' SearchQueryVariableTypeTimeSeries reduces each cycle, then reduces the cycle results to one
' number, and compares that number. All C3D searchers share one cached open file.
Imports EclipseBrowserWPF.EclipseBrowser

Namespace EclipseBrowser
    ''' <summary>
    ''' Only the first associated file with the MP extension is examined, and its match result is
    ''' returned directly, so later MP files are never consulted. The flag passed to
    ''' GetValueFromFile is True exactly when the variable name equals ST_Subjectname.
    ''' </summary>
    Friend Class FileTypeMP : Inherits FileTypeBase

        Public Sub New(variableName As String)
            MyBase.New(variableName)
        End Sub

        Public Overrides Function Search(node As EclipseNodeBaseClass, variable As SearchQueryVariableTypeBase) As Boolean
            For Each fileGroup In node.AssociatedFiles
                If fileGroup.FileType.HasExtension(FILETYPE_MP) Then
                    Return variable.IsMatch(GetValueFromFile(IO.Path.Combine(node.NodePath, fileGroup.Filename.Filename), MyVariableName = ST_Subjectname))
                End If
            Next
            Return False
        End Function
    End Class
    ''' <summary>
    ''' Same pattern as FileTypeMP, but for the first ENF file; the GetValueFromFile flag is True
    ''' exactly when the variable name equals ST_Filename.
    ''' </summary>
    Friend Class FileTypeENF : Inherits FileTypeBase

        Public Sub New(variableName As String)
            MyBase.New(variableName)
        End Sub

        Public Overrides Function Search(node As EclipseNodeBaseClass, variable As SearchQueryVariableTypeBase) As Boolean
            For Each fileGroup In node.AssociatedFiles
                If fileGroup.FileType.HasExtension(FILETYPE_ENF) Then
                    Return variable.IsMatch(GetValueFromFile(IO.Path.Combine(node.NodePath, fileGroup.Filename.Filename), MyVariableName = ST_Filename))
                End If
            Next
            Return False
        End Function
    End Class
    Friend Class FileTypeC3D : Inherits FileTypeBase

        ''' <summary>
        ''' 1 selects X, 2 selects Y, and any other value of 1 or more selects Z. Zero or below
        ''' means MyVariableName names a file property or a "group:parameter" pair rather than a
        ''' trajectory.
        ''' </summary>
        Private MyComponent As Integer
        ''' <summary>
        ''' Each event is a two-element pair of context and label, passed in that order to
        ''' GetEvents; the constructor replaces both defaults.
        ''' </summary>
        Private MyStartEvent() As String = {"Left", "Foot Strike"}
        Private MyEndEvent() As String = {"Left", "Foot Strike"}


        ''' <summary>
        ''' Shared by every FileTypeC3D instance, so consecutive conditions on the same node reuse
        ''' one opened file instead of reparsing it.
        ''' </summary>
        Private Shared MyCurrentlyOpenC3D As C3DLibrary.C3DFile = Nothing
        Public Sub New(variableName As String, component As Integer, startEvent() As String, endEvent() As String)
            MyBase.New(variableName)
            MyStartEvent = startEvent
            MyEndEvent = endEvent
            MyComponent = component
        End Sub


        ''' <summary>
        ''' Sorting ascending is what lets the pairing loop in Search take the first end time after
        ''' each start as that start's cycle end.
        ''' </summary>
        Private Function GetEvents(c3d As C3DLibrary.C3DFile, context As String, label As String) As Single()
            Dim lst As Single() = c3d.GetEvents(context, label)
            Array.Sort(lst)
            Return lst
        End Function

        Public Overrides Function Search(node As EclipseNodeBaseClass, variable As SearchQueryVariableTypeBase) As Boolean
            For Each fileGroup In node.AssociatedFiles
                If fileGroup.FileType.HasExtension(FILETYPE_C3D) Then
                    'We also keep a static reference to the last open C3D file so it does not have to be opened every time
                    If MyCurrentlyOpenC3D Is Nothing OrElse Not MyCurrentlyOpenC3D.FilePath = IO.Path.ChangeExtension(IO.Path.Combine(node.NodePath, fileGroup.Filename.Filename), FILETYPE_C3D) Then
                        ' The cache is cleared before the new file is constructed, so if the
                        ' constructor throws, the cache stays Nothing and the next search reopens
                        ' the file instead of using the previous one.
                        MyCurrentlyOpenC3D = Nothing
                        MyCurrentlyOpenC3D = New C3DLibrary.C3DFile(IO.Path.Combine(node.NodePath, fileGroup.Filename.Filename))
                    End If

                    'The start and end events are a bit special, they come in lists, apart from that the procedure is the same
                    Dim startTimes() As Single
                    Dim endTimes() As Single
                    startTimes = GetEvents(MyCurrentlyOpenC3D, MyStartEvent(0), MyStartEvent(1))
                    endTimes = GetEvents(MyCurrentlyOpenC3D, MyEndEvent(0), MyEndEvent(1))

                    ' With no start events, both lists are replaced by the whole file, even if end
                    ' events exist. For example, StartFrame 1, EndFrame 200 and VideoRate 100 give
                    ' one cycle from 0 s to 1.99 s.
                    If startTimes.Length = 0 Then
                        'When event timing fails, assume the whole file
                        ReDim startTimes(0)
                        ReDim endTimes(0)
                        startTimes(0) = (MyCurrentlyOpenC3D.StartFrame - 1) / MyCurrentlyOpenC3D.VideoRate
                        endTimes(0) = (MyCurrentlyOpenC3D.EndFrame - 1) / MyCurrentlyOpenC3D.VideoRate
                    End If


                    ' Trajectory mode: lst collects one Single() per cycle, and an invalid
                    ' trajectory leaves it empty.
                    If MyComponent >= 1 Then
                        Dim lst As New List(Of Single())
                        Dim trajectory As C3DLibrary.C3DTrajectory = MyCurrentlyOpenC3D.GetTrajectory(MyVariableName)
                        If trajectory.IsValid Then
                            ' Each start is paired with the first end strictly after it. Starts
                            ' {1.0, 2.2} with ends {0.5, 1.8, 3.0} give cycles 1.0–1.8 and
                            ' 2.2–3.0; a start with no later end contributes nothing.
                            For Each T1 In startTimes
                                If endTimes.Length > 0 Then
                                    For Each T2 In endTimes
                                        If T2 > T1 Then
                                            lst.Add(trajectory.GetValuesBetweenAsSingle(T1, T2, If(MyComponent = 1, C3DLibrary.EC3DTrajectoryComponent.X, If(MyComponent = 2, C3DLibrary.EC3DTrajectoryComponent.Y, C3DLibrary.EC3DTrajectoryComponent.Z))))
                                            Exit For
                                        End If
                                    Next
                                Else
                                    ' With no end events at all, each start time yields a
                                    ' one-sample array, and invalid samples are skipped.
                                    Dim v As C3DLibrary.C3DType = trajectory.GetValueAt(T1, If(MyComponent = 1, C3DLibrary.EC3DTrajectoryComponent.X, If(MyComponent = 2, C3DLibrary.EC3DTrajectoryComponent.Y, C3DLibrary.EC3DTrajectoryComponent.Z)))
                                    If v.IsValid Then
                                        lst.Add({v.ToSingle})
                                    End If
                                End If
                            Next
                        End If
                        ' An empty lst still reaches IsMatch; SearchQueryVariableTypeTimeSeries
                        ' returns False for it.
                        Return variable.IsMatch(lst)
                    Else
                        ' Any exception while reading a property or parameter makes the condition
                        ' fail instead of aborting the search.
                        Try
                            Select Case MyVariableName
                                Case C3D_SEARCH_CREATIONTIME
                                    'Comparisons against item filecreation
                                    Return variable.IsMatch(IO.File.GetCreationTime(MyCurrentlyOpenC3D.FilePath))
                                Case C3D_SEARCH_MODIFIEDTIME
                                    'Comparisons against item file modification
                                    Return variable.IsMatch(IO.File.GetLastWriteTime(MyCurrentlyOpenC3D.FilePath))
                                ' Frame counts are inclusive: StartFrame 1 and EndFrame 200 give
                                ' 200 samples, and at a VideoRate of 100 that is 2.0 seconds.
                                Case C3D_SEARCH_CROPPEDLENGTHSAMPLES
                                    'Comparison against amount of frames
                                    Return variable.IsMatch(MyCurrentlyOpenC3D.EndFrame - MyCurrentlyOpenC3D.StartFrame + 1)
                                Case C3D_SEARCH_CROPPEDLENGTHSECONDS
                                    'Comparison against amount of seconds
                                    Return variable.IsMatch((MyCurrentlyOpenC3D.EndFrame - MyCurrentlyOpenC3D.StartFrame + 1) / MyCurrentlyOpenC3D.VideoRate)
                                ' The name is split at the colon into group and parameter; a name
                                ' without a colon throws on index 1 and ends up as False.
                                Case Else
                                    'Regular comparison against c3d parameters
                                    Return variable.IsMatch(MyCurrentlyOpenC3D.GetParameterValue(MyVariableName.Split(":")(0), MyVariableName.Split(":")(1), 0, ""))
                            End Select
                        Catch ex As Exception

                        End Try
                        Return False
                    End If
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Collapses an array of samples into one value; it is used both per cycle and across cycles.
    ''' </summary>
    Friend MustInherit Class FunctionBase
        MustOverride Function GetValue(values() As Single) As Single
    End Class
    ''' <summary>
    ''' NaN samples are skipped: {1, NaN, 3} gives 2. An empty or all-NaN array gives NaN.
    ''' </summary>
    Class FunctionAverage : Inherits FunctionBase
        Public Overrides Function GetValue(values() As Single) As Single
            Dim num As Integer = 0
            Dim sum As Single = 0
            For A As Integer = 0 To values.Length - 1
                If Not Single.IsNaN(values(A)) Then
                    sum += values(A)
                    num += 1
                End If
            Next
            If num > 0 Then
                Return sum / num
            Else
                Return Single.NaN
            End If
        End Function
    End Class
    ''' <summary>
    ''' NaN never compares greater, so it is ignored: {2, NaN, 5} gives 5. If nothing exceeds
    ''' Single.MinValue, as with an empty or all-NaN array, the result is NaN.
    ''' </summary>
    Class FunctionMax : Inherits FunctionBase
        Public Overrides Function GetValue(values() As Single) As Single
            Dim m As Single = Single.MinValue
            For A As Integer = 0 To values.Length - 1
                If values(A) > m Then m = values(A)
            Next
            If m > Single.MinValue Then
                Return m
            Else
                Return Single.NaN
            End If
        End Function
    End Class
    ''' <summary>
    ''' Mirror of FunctionMax: NaN is ignored, and an empty or all-NaN array yields NaN.
    ''' </summary>
    Class FunctionMin : Inherits FunctionBase
        Public Overrides Function GetValue(values() As Single) As Single
            Dim m As Single = Single.MaxValue
            For A As Integer = 0 To values.Length - 1
                If values(A) < m Then m = values(A)
            Next
            If m < Single.MaxValue Then
                Return m
            Else
                Return Single.NaN
            End If
        End Function
    End Class
    ''' <summary>
    ''' Returns the first sample unchanged, NaN included; an empty array throws.
    ''' </summary>
    Class FunctionFirst : Inherits FunctionBase
        Public Overrides Function GetValue(values() As Single) As Single
            Return values(0)
        End Function
    End Class

    ''' <summary>
    ''' The constructor accepts only an operator whose enum name matches the given string exactly,
    ''' case included, within the subclass's allowed set; anything else throws.
    ''' </summary>
    Friend MustInherit Class SearchQueryVariableTypeBase
        Protected MyComparisonOperator As XMLDefaultsSearch.EComparisons
        MustOverride Function IsMatch(value As Object) As Boolean
        ''' <summary>
        ''' Set to the value most recently passed to IsMatch. For time series it holds the reduced
        ''' number, because the base class records it.
        ''' </summary>
        Public MyLastComparisonValue

        Protected Sub New(comparisonOperator As String, allowedOperators As XMLDefaultsSearch.EComparisons())
            Dim Found As Boolean = False
            For Each Comp In allowedOperators
                If Comp.ToString = comparisonOperator Then
                    MyComparisonOperator = Comp
                    Found = True
                End If
            Next
            If Not Found Then Throw New Exception("Unknown operator """ & comparisonOperator & """ in Search Query!")
        End Sub
    End Class
    ''' <summary>
    ''' Matching is case-insensitive because both sides are lowercased before each comparison.
    ''' </summary>
    Friend Class SearchQueryVariableTypeString : Inherits SearchQueryVariableTypeBase
        Private MyComparisonString As String = ""

        Public Sub New(comparisonOperator As String, comparisonValue As String)
            MyBase.New(comparisonOperator, XMLDefaultsSearch.StringComparisons)
            MyComparisonString = comparisonValue
        End Sub
        Public Overrides Function IsMatch(value As Object) As Boolean
            MyLastComparisonValue = value
            Select Case MyComparisonOperator
                Case XMLDefaultsSearch.EComparisons.BeginsWith : Return value.ToString.ToLower.StartsWith(MyComparisonString.ToLower)
                Case XMLDefaultsSearch.EComparisons.EndsWith : Return value.ToString.ToLower.EndsWith(MyComparisonString.ToLower)
                Case XMLDefaultsSearch.EComparisons.Equal : Return value.ToString.ToLower = MyComparisonString.ToLower
                Case XMLDefaultsSearch.EComparisons.Contains : Return value.ToString.ToLower.Contains(MyComparisonString.ToLower)
                Case Else : Return False
            End Select
        End Function
    End Class
    Friend Class SearchQueryVariableTypeDate : Inherits SearchQueryVariableTypeBase
        Private MyComparisonDate As Date = Date.Now
        Public Sub New(comparisonOperator As String, comparisonValue As String)
            MyBase.New(comparisonOperator, XMLDefaultsSearch.DateComparisons)
            Try
                MyComparisonDate = Date.Parse(comparisonValue)
            Catch
                Throw New Exception("Unknown date string """ & comparisonValue & """ in Search Query!")
            End Try
        End Sub
        Public Overrides Function IsMatch(value As Object) As Boolean
            MyLastComparisonValue = value
            Dim dateValue As Date
            ' If the text is not a recognised date, it is read as six comma-separated parts in
            ' year, month, day, hour, minute, second order; any other shape fails the match.
            If Not Date.TryParse(value.ToString, dateValue) Then
                Dim parts = value.ToString.Split(",")
                If parts.Length = 6 Then
                    'Assume a Year,month,day,hour,min,sec format
                    dateValue = New Date(parts(0), parts(1), parts(2), parts(3), parts(4), parts(5))
                Else
                    Return False
                End If
            End If

            Select Case MyComparisonOperator
                ' Only the calendar date is compared, so OnDate matches any time of day on that
                ' day.
                Case XMLDefaultsSearch.EComparisons.AfterDate : Return Date.Compare(dateValue.Date, MyComparisonDate.Date) > 0
                Case XMLDefaultsSearch.EComparisons.BeforeDate : Return Date.Compare(dateValue.Date, MyComparisonDate.Date) < 0
                Case XMLDefaultsSearch.EComparisons.OnDate : Return Date.Compare(dateValue.Date, MyComparisonDate.Date) = 0
                Case XMLDefaultsSearch.EComparisons.NotOnDate : Return Date.Compare(dateValue.Date, MyComparisonDate.Date) <> 0
                Case Else : Return False
            End Select
        End Function
    End Class
    Friend MustInherit Class SearchQueryVariableTypeNumberbase : Inherits SearchQueryVariableTypeBase
        Protected MyComparisonNumber As Double = Double.NaN
        Protected MyUnit As String
        Public Sub New(comparisonOperator As String, comparisonValue As String, unit As String)
            MyBase.New(comparisonOperator, XMLDefaultsSearch.NumberComparisons)
            Try
                MyUnit = unit
                ' The comparison value is parsed with the current culture, while IsMatch parses
                ' incoming values with the invariant culture and NumberStyles.Any.
                MyComparisonNumber = Double.Parse(comparisonValue)
            Catch
                Throw New Exception("Unknown number string """ & comparisonValue & """ in Search Query!")
            End Try
        End Sub

        Public Overrides Function IsMatch(value As Object) As Boolean
            MyLastComparisonValue = value
            Try
                Dim numberValue As Double
                ' Unparseable values, and any exception, give False. A value that parses as NaN
                ' fails every operator except NotEqual.
                If Double.TryParse(value.ToString, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.InvariantInfo, numberValue) Then
                    'Check number
                    Select Case MyComparisonOperator
                        Case XMLDefaultsSearch.EComparisons.Equal : Return numberValue = MyComparisonNumber
                        Case XMLDefaultsSearch.EComparisons.GreaterThan : Return numberValue > MyComparisonNumber
                        Case XMLDefaultsSearch.EComparisons.GreaterThanOrEqual : Return numberValue >= MyComparisonNumber
                        Case XMLDefaultsSearch.EComparisons.LessThan : Return numberValue < MyComparisonNumber
                        Case XMLDefaultsSearch.EComparisons.LessThanOrEqual : Return numberValue <= MyComparisonNumber
                        Case XMLDefaultsSearch.EComparisons.NotEqual : Return numberValue <> MyComparisonNumber
                        Case Else : Return False
                    End Select
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function
    End Class
    Friend Class SearchQueryVariableTypeNumber : Inherits SearchQueryVariableTypeNumberbase
        Public Sub New(comparisonOperator As String, comparisonValue As String, unit As String)
            MyBase.New(comparisonOperator, comparisonValue, unit)
        End Sub
    End Class
    ''' <summary>
    ''' Two-stage reduction. Cycles {{1,3},{5,7}} with an average cycle function and a max return
    ''' function become {2,6}, then 6, which is then compared numerically. FUNCTYPE_ALL leaves the
    ''' cycle function as Nothing, and FUNCTYPE_VALUE maps to FunctionFirst.
    ''' </summary>
    Friend Class SearchQueryVariableTypeTimeSeries : Inherits SearchQueryVariableTypeNumberbase
        Private MyReturnFunction As FunctionBase
        Private MyCycleFunction As FunctionBase

        Public Sub New(comparisonOperator As String, comparisonValue As String, unit As String, cycleFunction As String, returnFunction As String)
            MyBase.New(comparisonOperator, comparisonValue, unit)
            Select Case returnFunction
                Case FUNCTYPE_MAX : MyReturnFunction = New FunctionMax
                Case FUNCTYPE_MIN : MyReturnFunction = New FunctionMin
                Case FUNCTYPE_AVG : MyReturnFunction = New FunctionAverage
                Case FUNCTYPE_FIRST : MyReturnFunction = New FunctionFirst
                Case Else : Throw New Exception("Unknown return function """ & returnFunction & """ in Search Query!")
            End Select
            Select Case cycleFunction
                Case FUNCTYPE_MAX : MyCycleFunction = New FunctionMax
                Case FUNCTYPE_MIN : MyCycleFunction = New FunctionMin
                Case FUNCTYPE_AVG : MyCycleFunction = New FunctionAverage
                Case FUNCTYPE_ALL : MyCycleFunction = Nothing
                Case FUNCTYPE_VALUE : MyCycleFunction = New FunctionFirst
                Case Else : Throw New Exception("Unknown return function """ & returnFunction & """ in Search Query!")
            End Select
        End Sub

        Public Overrides Function IsMatch(value As Object) As Boolean
            Try
                ' A value that is not a List(Of Single()) fails the match.
                Dim asList As List(Of Single()) = TryCast(value, List(Of Single()))
                If asList IsNot Nothing Then
                    Dim MyValues(0) As Single
                    ' With no cycle function, only the first cycle's raw samples are reduced. On
                    ' an empty list, asList(0) throws and the Catch returns False.
                    If MyCycleFunction Is Nothing Then
                        MyValues = asList(0)
                    Else
                        ' One reduced value per cycle, so MyValues has the same length as asList.
                        ReDim MyValues(asList.Count - 1)
                        For A As Integer = 0 To asList.Count - 1
                            MyValues(A) = MyCycleFunction.GetValue(asList(A))
                        Next
                    End If

                    ' An empty list with a cycle function produces an empty MyValues and falls
                    ' through to False.
                    If MyValues.Length > 0 AndAlso Not MyReturnFunction Is Nothing Then
                        Return MyBase.IsMatch(MyReturnFunction.GetValue(MyValues))
                    End If

                End If
            Catch ex As Exception
                Return False
            End Try
            Return False
        End Function
    End Class
End Namespace
