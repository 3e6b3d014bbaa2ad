' Keeps module-wide state for subject measurements. LoadXMLMapFile reads a mapping XML into
' parallel name lists, an adapter file name and a list of extra files. AddElementToList then
' translates an element's name through those lists, prefixes "$", and appends a new
' SubjectMeasurement. Translation reads FusionNames at call time, so the map needs to be loaded
' before elements are added for names to be mapped. SubjectMeasurement strips a context prefix
' taken from Globals.ContextStrings off a name and keeps one value per context. Slots 0, 1 and 2
' back the Left, Right and General values and colours.
Imports System.Globalization
Imports EclipseBrowserWPF.EclipseBrowser

Friend Module SubjectMeasurementsModule
    ''' <summary>
    ''' Every AddElementToList call appends a new SubjectMeasurement; nothing in this module merges
    ''' entries that share a name.
    ''' </summary>
    Public subjectMeasurements As New ArrayList
    ''' <summary>
    ''' FusionNames and ValnebexNames are parallel, so the entry at one index maps to the entry at
    ''' the same index in the other. Loading appends without clearing.
    ''' </summary>
    Public FusionNames As New ArrayList
    Public ValnebexNames As New ArrayList
    ''' <summary>
    ''' Filled from the Name attribute of PolygonExtraFilesToCopy elements; duplicates are kept.
    ''' </summary>
    Public ExtraFilesToCopy As New ArrayList

    ''' <summary>
    ''' This default stays unless the map file has a PolygonAdapterFilename element; if there are
    ''' several, the last one read wins.
    ''' </summary>
    Public PolygonAdapterFilename As String = "Renrovan.Fusion.Valnebex.TestAdapter.exe"

    Public Sub LoadXMLMapFile()
        Dim FileName As String
        Dim Nodes As IEnumerable

        ' The path is the public documents folder, then EclipseFolder, then
        ' Fusion2ValnebexMap.xml. If the file is absent, every list and the default stay as they
        ' were.
        FileName = Globals.GetPublicDocumentsFolder(False)
        FileName = IO.Path.Combine(FileName, Globals.EclipseFolder)
        FileName = IO.Path.Combine(FileName, "Fusion2ValnebexMap.xml")

        If IO.File.Exists(FileName) Then
            ' Takes the direct children of every FusionFieldMapping element anywhere in the
            ' document.
            Nodes = XDocument.Load(FileName).Descendants("FusionFieldMapping").Elements

            For Each e As XElement In Nodes
                With e

                    ' Compares against unqualified names, so elements with other names, or names
                    ' in a namespace, are skipped.
                    Select Case e.Name
                        Case "SubjectParameter"
                            ' Both attributes are required, so the two lists stay the same length
                            ' and aligned by index.
                            If .@FusionName IsNot Nothing AndAlso .@ValnebexName IsNot Nothing Then
                                FusionNames.Add(.@FusionName)
                                ValnebexNames.Add(.@ValnebexName)
                            End If
                        Case "PolygonAdapterFilename"
                            PolygonAdapterFilename = e.Value
                        Case "PolygonExtraFilesToCopy"
                            If .@Name IsNot Nothing Then ExtraFilesToCopy.Add(.@Name)
                    End Select

                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Requires "name" and "value" attributes, with the value in invariant format such as "12.5". A
    ''' name found in FusionNames is replaced by the ValnebexNames entry at the same index, then "$"
    ''' is prefixed.
    ''' </summary>
    Public Sub AddElementToList(ByRef e As XElement)
        ' A missing name or value attribute throws NullReferenceException, and a value that is not
        ' a number throws FormatException.
        Dim s As String = e.Attribute("name").Value
        Dim ind As Integer = FusionNames.IndexOf(s)

        ' IndexOf returns the first match. If a name sits at index 2 of FusionNames, it becomes
        ' ValnebexNames(2); unmapped names pass through unchanged.
        If ind >= 0 Then s = CStr(ValnebexNames(ind))

        subjectMeasurements.Add(New SubjectMeasurement("$" & s, Double.Parse(e.Attribute("value").Value, NumberFormatInfo.InvariantInfo)))
    End Sub

    Public Class SubjectMeasurement

        Private MyName As String
        ''' <summary>
        ''' MyValues and MyContexts are parallel, and both grow by one element for each new context.
        ''' </summary>
        Private MyValues As Double() = {}
        Private MyContexts As String() = {}

        Public Sub New(name As String, value As Double)
            Add(name, value)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return MyName
            End Get
        End Property

        Private Function GetValue(ind As Integer) As String
            ' The slot number 0 to 2 is turned into that context's position in MyContexts. The
            ' result is empty when that context was never added or its value is positive infinity.
            ind = Array.IndexOf(MyContexts, Globals.ContextStrings(ind))
            If ind < 0 Then
                Return ""
            ElseIf MyValues.Length >= ind AndAlso MyValues(ind) <> Double.PositiveInfinity Then
                Return MyValues(ind).ToString(NumberFormatInfo.InvariantInfo)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' The setter discards the assigned value, so writes through this property change nothing;
        ''' ValueRight and ValueGeneral behave the same way.
        ''' </summary>
        Public Property ValueLeft As String
            Get
                Return GetValue(0)
            End Get
            Set(value As String)
            End Set
        End Property

        Public Property ValueRight As String
            Get
                Return GetValue(1)
            End Get
            Set(value As String)
            End Set
        End Property

        Public Property ValueGeneral As String
            Get
                Return GetValue(2)
            End Get
            Set(value As String)
            End Set
        End Property

        Public ReadOnly Property ColourLeft As Windows.Media.Color
            Get
                ' Uses the slot's colour from ContextColours only when that context has a stored
                ' value, and InvalidColour otherwise.
                If Array.IndexOf(MyContexts, Globals.ContextStrings(0)) < 0 Then
                    Return Globals.InvalidColour
                Else
                    Return Globals.ContextColours(0)
                End If
            End Get
        End Property

        Public ReadOnly Property ColourRight As Windows.Media.Color
            Get
                If Array.IndexOf(MyContexts, Globals.ContextStrings(1)) < 0 Then
                    Return Globals.InvalidColour
                Else
                    Return Globals.ContextColours(1)
                End If
            End Get
        End Property

        Public ReadOnly Property ColourGeneral As Windows.Media.Color
            Get
                If Array.IndexOf(MyContexts, Globals.ContextStrings(2)) < 0 Then
                    Return Globals.InvalidColour
                Else
                    Return Globals.ContextColours(2)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Goes through ContextStrings in order, and the first match wins and is removed from the
        ''' ByRef name. With a context string "Xy", both "XyFoo" and "XFoo" become "Foo". The
        ''' single-letter form needs an uppercase second character, so a name with a matching first
        ''' letter but only one character, or an empty name, throws.
        ''' </summary>
        Private Function ReturnContextAndRemoveContextFromName(ByRef name As String) As String
            For Each x As String In Globals.ContextStrings
                If name.StartsWith(x) Then
                    name = name.Substring(x.Length)
                    Return x
                ElseIf name(0) = x(0) AndAlso Char.IsUpper(name(1)) Then
                    name = name.Substring(1)
                    Return x
                End If
            Next

            ' With no match, the empty string becomes its own context key in Add, which GetValue
            ' looks up only if ContextStrings contains it.
            Return ""
        End Function

        Public Sub Add(name As String, value As Double)
            ' A context that was seen before overwrites its value. A new context is appended to
            ' both arrays, since ReDim Preserve with the old length as upper bound adds one slot.
            Dim Context As String = ReturnContextAndRemoveContextFromName(name)
            Dim ind As Integer = Array.IndexOf(MyContexts, Context)

            If ind < 0 Then
                ReDim Preserve MyContexts(MyContexts.Length)
                ReDim Preserve MyValues(MyValues.Length)
                MyContexts(MyContexts.Length - 1) = Context
                MyValues(MyValues.Length - 1) = value
            Else
                MyValues(ind) = value
            End If

            ' Each call replaces the name with the stripped name from that call.
            MyName = name
        End Sub

        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            ' A string compares by its context-stripped form, so "XyFoo" equals a measurement
            ' named "Foo"; another SubjectMeasurement is equal only if it is the same instance.
            If TypeOf obj Is String Then
                Dim s As String = CStr(obj)
                ReturnContextAndRemoveContextFromName(s)
                Return s = MyName
            ElseIf TypeOf obj Is SubjectMeasurement Then
                Return obj Is Me
            Else
                Return False
            End If
        End Function

    End Class

End Module
