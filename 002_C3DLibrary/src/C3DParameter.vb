''' <summary>
''' Represents one entry of the ANALYSIS group: a named scalar result with subject, unit and value.
''' It is stored as matching positions across the NAMES, CONTEXTS, DESCRIPTIONS, SUBJECTS, UNITS and
''' VALUES parameters. The adding constructor takes a C3DParamTransferClass and appends one slot to
''' each parameter, checking that every slot shares the index reserved by NAMES. A left or right
''' side is not kept in the stored name but in the context, and the Name property joins or splits
''' the two. Equals lets callers test whether a transfer object already exists in the file.
''' </summary>
Public Class C3DParameter
    Inherits C3DBase

    Public Sub New(ByVal index As Integer(), ByRef file As C3DFile)
        MyBase.New(file, index, False)
    End Sub

    'Create new parameter
    Public Sub New(ByRef file As C3DFile, ByVal p As C3DParamTransferClass)
        MyBase.New(file)
        ' An empty name is appended first only to reserve the index; the real name and context are
        ' written by the Name assignment at the end, once every other slot exists.
        MyIndex = file.AddParameterValue(GroupName, NameParamName, "")
        'The context is always "General" in this case
        'the DESCRIPTIONS parameter is always empty
        If file.AddParameterValue(GroupName, "CONTEXTS", "")(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        If file.AddParameterValue(GroupName, "DESCRIPTIONS", "")(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")

        'The other parameters need to be given a value
        If file.AddParameterValue(GroupName, "SUBJECTS", p.Subject)(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        If file.AddParameterValue(GroupName, "UNITS", p.Unit)(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        If file.AddParameterValue(GroupName, "VALUES", p.Value)(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        Name = p.Label
    End Sub

    'In the ANALYSIS group there is not something like "NAME" so the real name is stored in context
    Public Overrides Property Name() As String
        Get
            Dim C = Context
            ' The side is prefixed with a space: stored "Knee Angle" with context Left reads
            ' back as "Left Knee Angle".
            If C.Name = "Left" OrElse C.Name = "Right" Then
                Return C.Name & " " & MyBase.Name
            Else
                Return MyBase.Name
            End If
        End Get
        Set(value As String)
            ' The side word is cut off and the rest trimmed, so "Left Knee Angle" stores "Knee
            ' Angle" with context Left; names without a side get context General.
            If value.StartsWith("Left") Then
                MyBase.Name = (value.Substring("Left".Length)).Trim()
                MyFile.SetParameterValue("ANALYSIS", "CONTEXTS", "Left", MyIndex)
            ElseIf value.StartsWith("Right") Then
                MyBase.Name = (value.Substring("Right".Length)).Trim()
                MyFile.SetParameterValue("ANALYSIS", "CONTEXTS", "Right", MyIndex)
            Else
                MyBase.Name = value
                MyFile.SetParameterValue("ANALYSIS", "CONTEXTS", "General", MyIndex)
            End If
        End Set
    End Property

    Friend Overrides Function Clone(index As Integer()) As C3DBase
        Return New C3DParameter(index, MyFile)
    End Function

    Friend Overrides Function GroupName() As String
        Return "ANALYSIS"
    End Function

    Protected Overrides Function NameParamName() As String
        Return "NAMES"
    End Function

    Private ReadOnly Property Context As C3DContext
        Get
            Return MyFile.GetContext(MyFile.GetParameterValue("ANALYSIS", "CONTEXTS", MyIndex, "").ToString())
        End Get
    End Property

    Public ReadOnly Property Subject As C3DSubject
        Get
            Return MyFile.GetSubject(MyFile.GetParameterValue("ANALYSIS", "SUBJECTS", MyIndex, "").ToString())
        End Get
    End Property

    Public Property Unit As String
        Get
            Return MyFile.GetParameterValue("ANALYSIS", "UNITS", MyIndex, "").ToString()
        End Get
        Set(ByVal value As String)
            ' The setter overwrites only the slot at this parameter's index.
            MyFile.SetParameterValue(GroupName, "UNITS", value, MyIndex)
        End Set
    End Property

    Public Property Value As Single
        Get
            ' A missing VALUES entry reads as 0.
            Return CSng(MyFile.GetParameterValue("ANALYSIS", "VALUES", MyIndex, 0.0))
        End Get
        Set(ByVal value As Single)
            MyFile.SetParameterValue(GroupName, "VALUES", value, MyIndex)
        End Set
    End Property

    Protected Overrides Function CreateXML() As XElement
        Return New XElement(<Parameter Context=<%= Context.Name %> Subject=<%= Subject.Name %> Unit=<%= Unit %> Value=<%= Value %>/>)
    End Function

    ''' <summary>
    ''' Two C3DParameters are equal only when they are the same object. A transfer object matches
    ''' when its label equals the full side-prefixed Name and its subject equals the subject name;
    ''' unit and value are ignored.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is C3DParameter Then
            Return obj Is Me
        ElseIf TypeOf obj Is C3DParamTransferClass Then
            Dim p As C3DParamTransferClass = obj
            Return p.Label = Name AndAlso p.Subject = Subject.Name
        Else
            Return False
        End If
    End Function
End Class

Public Class C3DParamTransferClass
    Public Label As String = ""
    ''' <summary>
    ''' Value starts as NaN and the other fields as empty strings, though the constructor sets all
    ''' four.
    ''' </summary>
    Public Value As Single = Single.NaN
    Public Subject As String = ""
    Public Unit As String = ""

    Public Sub New(ByVal _label As String, ByVal _subject As String, ByVal _unit As String, ByVal _value As Single)
        Label = _label
        Value = _value
        Subject = _subject
        Unit = _unit
    End Sub
End Class
