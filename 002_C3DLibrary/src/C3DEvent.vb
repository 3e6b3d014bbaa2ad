''' <summary>
''' Models timed events stored in the EVENT group of a C3DFile. C3DAddEvent is a plain holder of
''' time, context and label used to request a new event. The C3DEvent constructor writes that
''' request into the file as one entry in each of several parallel EVENT parameters, and C3DEvent
''' then reads those entries back by its index. Events order by time and match a C3DAddEvent by
''' context, label and near-equal time, so callers can tell whether an event is already in the file.
''' </summary>
Public Class C3DAddEvent
    Private MyTime As Single
    Private MyContext As String
    Private MyLabel As String

    Public Sub New(ByVal time As Single, ByVal context As String, ByVal label As String)
        MyTime = time
        MyContext = context
        MyLabel = label
    End Sub

    Public ReadOnly Property Time As Single
        Get
            Return MyTime
        End Get
    End Property

    Public ReadOnly Property Context As String
        Get
            Return MyContext
        End Get
    End Property

    Public ReadOnly Property Label As String
        Get
            Return MyLabel
        End Get
    End Property
End Class

<Diagnostics.DebuggerDisplay("Type = {Type().ToString()}, Time = {Time()}")> _
Public Class C3DEvent
    Inherits C3DBase
    Implements IComparable

    Public Sub New(ByVal index As Integer(), ByRef file As C3DFile)
        MyBase.New(file, index, False)
    End Sub

    'Create new event
    Public Sub New(ByRef file As C3DFile, ByVal ev As C3DAddEvent)
        MyBase.New(file)
        'Add the context to C3D (possible the context is already present)
        Dim Minutes As Long = CLng(ev.Time) \ 60
        Dim Seconds As Single = (ev.Time - Minutes * 60)
        Dim Times() As Single = {CSng(Minutes), Seconds}

        ' The CONTEXTS slot fixes this event's index. Every later parameter must land at the same
        ' position MyIndex(1), or the parallel arrays would describe different events, so a
        ' mismatch throws.
        MyIndex = file.AddParameterValue(GroupName, "CONTEXTS", ev.Context)
        Dim icon As Integer = 0
        ' Only the labels "Foot Strike" and "Foot Off" get icons 1 and 2; any other label keeps 0
        ' and is marked with generic flag 1 below.
        If ev.Label = "Foot Strike" Then icon = 1
        If ev.Label = "Foot Off" Then icon = 2
        Dim ReturnValue() As Integer = file.AddParameterValue(GroupName, "ICON_IDS", icon)
        If ReturnValue(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        If file.AddParameterValue(GroupName, "LABELS", ev.Label)(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        ReturnValue = file.AddParameterValue(GroupName, "DESCRIPTIONS", C3DConstants.C3DAddedByProCalc)
        If ReturnValue(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        ' The event is attributed to the file's first subject.
        ReturnValue = file.AddParameterValue(GroupName, "SUBJECTS", file.GetSubject(0).Name)
        If ReturnValue(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        ReturnValue = file.AddParameterValue(GroupName, "TIMES", Times)
        If ReturnValue(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
        If file.AddParameterValue(GroupName, "GENERIC_FLAGS", If(icon = 0, CByte(1), CByte(0)))(1) <> MyIndex(1) Then Throw New Exception("C3D FORMAT ERROR")
    End Sub

    ''' <summary>
    ''' Orders events by Time; any object that is not a C3DEvent compares as equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj Is C3DEvent Then
            Dim e As C3DEvent = obj
            If Time < e.Time Then
                Return -1
            ElseIf Time > e.Time Then
                Return 1
            Else
                Return 0
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Two C3DEvents are equal only when they are the same object. A C3DAddEvent matches when the
    ''' context name and label agree and its time is within 0.0001 s of this event's.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is C3DEvent Then
            Return obj Is Me
        ElseIf TypeOf obj Is C3DAddEvent Then
            Dim e As C3DAddEvent = obj
            Dim t As Single = Me.Time
            Return (e.Context = Context.Name AndAlso e.Label = Label AndAlso e.Time >= t - 0.0001F AndAlso e.Time <= t + 0.0001F)
        Else
            Return False
        End If
    End Function

    Protected Overrides Function CreateXML() As XElement
        Return New XElement(<Event Time=<%= Time %> Label=<%= Label %> Context=<%= Context.Name %> Subject=<%= Subject.Name %> GenericFlag=<%= GenericFlag %>/>)
    End Function

    Friend Overrides Function Clone(index As Integer()) As C3DBase
        Return New C3DEvent(index, MyFile)
    End Function

    Friend Overrides Function GroupName() As String
        Return "EVENT"
    End Function

    Protected Overrides Function NameParamName() As String
        Return "LABELS"
    End Function

    Public ReadOnly Property Time As Single
        Get
            Dim Times() As Single = MyFile.GetParameterValue(GroupName, "TIMES", MyIndex, Nothing)
            ' An event with no TIMES entry reads as time 0.
            If Times Is Nothing Then Return 0
            Return 60.0 * Times(0) + Times(1)
        End Get
    End Property

    Public ReadOnly Property Label As String
        Get
            Return MyFile.GetParameterValue(GroupName, "LABELS", MyIndex, "Event").ToString()
        End Get
    End Property

    Public ReadOnly Property Subject As C3DSubject
        Get
            ' The stored subject name is resolved to a C3DSubject object through the file.
            Return MyFile.GetSubject(MyFile.GetParameterValue(GroupName, "SUBJECTS", MyIndex, "").ToString())
        End Get
    End Property

    Public ReadOnly Property Context As C3DContext
        Get
            Return MyFile.GetContext(MyFile.GetParameterValue(GroupName, "CONTEXTS", MyIndex, "").ToString())
        End Get
    End Property

    Public ReadOnly Property IconID As Integer
        Get
            Return MyFile.GetParameterValue(GroupName, "ICON_IDS", MyIndex, -1)
        End Get
    End Property

    Public ReadOnly Property GenericFlag As Integer
        Get
            Return MyFile.GetParameterValue(GroupName, "GENERIC_FLAGS", MyIndex, 0)
        End Get
    End Property
End Class
