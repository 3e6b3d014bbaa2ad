''' <summary>
''' Base for typed values. Unsupported arithmetic returns Unknown instead of throwing.
''' </summary>
Public MustInherit Class C3DType

    ''' <summary>
    ''' Each subclass sets its own rule; C3DString always returns True.
    ''' </summary>
    Public MustOverride Function IsValid() As Boolean

    ''' <summary>
    ''' Shared instances. UnknownArray is an empty array used as the failure result for array
    ''' queries.
    ''' </summary>
    Public Shared Unknown As New C3DUnknownValue
    ''' <summary>
    ''' Both are single shared instances, so every default arithmetic result is the same object.
    ''' Neither field is ReadOnly, so reassigning one changes what every caller gets back.
    ''' </summary>
    Public Shared UnknownArray() As C3DUnknownValue = New C3DUnknownValue() {}

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Each default returns Unknown. A subclass supports an operation only by overriding the
    ''' matching method.
    ''' </summary>
    Protected Overridable Function Plus(ByRef other As C3DType) As C3DType
        Return C3DType.Unknown
    End Function

    Protected Overridable Function Minus(ByRef other As C3DType) As C3DType
        Return C3DType.Unknown
    End Function

    Protected Overridable Function Mult(ByRef other As C3DType) As C3DType
        Return C3DType.Unknown
    End Function

    Protected Overridable Function Div(ByRef other As C3DType) As C3DType
        Return C3DType.Unknown
    End Function

    ''' <summary>
    ''' The Double overloads are separate methods. Overriding Plus for C3DType does not enable
    ''' adding a Double, and the reverse also holds.
    ''' </summary>
    Protected Overridable Function Plus(ByRef d As Double) As C3DType
        Return C3DType.Unknown
    End Function

    Protected Overridable Function Minus(ByRef d As Double) As C3DType
        Return C3DType.Unknown
    End Function

    Protected Overridable Function Mult(ByRef d As Double) As C3DType
        Return C3DType.Unknown
    End Function

    Protected Overridable Function Div(ByRef d As Double) As C3DType
        Return C3DType.Unknown
    End Function

    ''' <summary>
    ''' Dispatch uses the left operand's type only, so a point plus a C3DSingle gives Unknown.
    ''' </summary>
    Public Shared Operator +(o1 As C3DType, o2 As C3DType) As C3DType
        ' The left operand must not be Nothing, because the call is made on it. If it is Nothing,
        ' a NullReferenceException is raised.
        Return o1.Plus(o2)
    End Operator

    Public Shared Operator -(o1 As C3DType, o2 As C3DType) As C3DType
        Return o1.Minus(o2)
    End Operator

    Public Shared Operator *(o1 As C3DType, o2 As C3DType) As C3DType
        Return o1.Mult(o2)
    End Operator

    Public Shared Operator /(o1 As C3DType, o2 As C3DType) As C3DType
        Return o1.Div(o2)
    End Operator

    Public Shared Operator +(o1 As C3DType, o2 As Double) As C3DType
        ' Overload resolution picks Plus(Double) here. For example, a C3DString plus 2.0 gives
        ' Unknown, because C3DString does not override that method.
        Return o1.Plus(o2)
    End Operator

    Public Shared Operator -(o1 As C3DType, o2 As Double) As C3DType
        Return o1.Minus(o2)
    End Operator

    Public Shared Operator *(o1 As C3DType, o2 As Double) As C3DType
        Return o1.Mult(o2)
    End Operator

    Public Shared Operator /(o1 As C3DType, o2 As Double) As C3DType
        Return o1.Div(o2)
    End Operator

    ''' <summary>
    ''' Non-point values report NaN coordinates.
    ''' </summary>
    Public Overridable ReadOnly Property X As Single
        Get
            ' NaN compares unequal to everything, including itself. Callers must test with
            ' Single.IsNaN rather than with =.
            Return Single.NaN
        End Get
    End Property
    Public Overridable ReadOnly Property Y As Single
        Get
            Return Single.NaN
        End Get
    End Property
    Public Overridable ReadOnly Property Z As Single
        Get
            Return Single.NaN
        End Get
    End Property

    Public MustOverride Function ToSingle() As Single

    Public MustOverride Function ToDouble() As Double

    Public MustOverride Overrides Function ToString() As String

    ''' <summary>
    ''' The Boolean result reports whether the text was accepted, so callers should check it rather
    ''' than expect an exception.
    ''' </summary>
    Public MustOverride Function FromString(str As String) As Boolean

End Class
