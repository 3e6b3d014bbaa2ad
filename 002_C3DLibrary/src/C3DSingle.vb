''' <summary>
''' Wraps one Single value. Each arithmetic operation returns a new C3DSingle and leaves the
''' original unchanged. Another C3DType operand is converted through its ToSingle, so combining with
''' a point, box or unknown value throws. A Double operand is applied directly and the result is
''' narrowed back to Single. IsValid is False only for NaN.
''' </summary>
<System.Diagnostics.DebuggerDisplay("Value = {MySingle}")>
Public Class C3DSingle
    Inherits C3DType
    Private MySingle As Single = 0

    Protected Overrides Function Plus(ByRef other As C3DType) As C3DType
        Return New C3DSingle(MySingle + other.ToSingle)
    End Function

    Protected Overrides Function Minus(ByRef other As C3DType) As C3DType
        Return New C3DSingle(MySingle - other.ToSingle)
    End Function

    Protected Overrides Function Mult(ByRef other As C3DType) As C3DType
        Return New C3DSingle(MySingle * other.ToSingle)
    End Function

    Protected Overrides Function Div(ByRef other As C3DType) As C3DType
        ' Dividing by a zero operand gives infinity, or NaN for 0/0, which then makes IsValid
        ' False.
        Return New C3DSingle(MySingle / other.ToSingle)
    End Function

    Protected Overrides Function Plus(ByRef d As Double) As C3DType
        Return New C3DSingle(MySingle + d)
    End Function

    Protected Overrides Function Minus(ByRef d As Double) As C3DType
        Return New C3DSingle(MySingle - d)
    End Function

    Protected Overrides Function Mult(ByRef d As Double) As C3DType
        Return New C3DSingle(MySingle * d)
    End Function

    Protected Overrides Function Div(ByRef d As Double) As C3DType
        Return New C3DSingle(MySingle / d)
    End Function

    Public Overrides Function IsValid() As Boolean
        ' Widening to Double keeps NaN as NaN, so this test catches a NaN Single.
        Return Not Double.IsNaN(MySingle)
    End Function

    Public Sub New(value As Single)
        MySingle = value
    End Sub

    ''' <summary>
    ''' Throws whenever the argument's ToSingle throws, for example when given a point.
    ''' </summary>
    Public Sub New(ByRef value As C3DType)
        MySingle = value.ToSingle()
    End Sub

    Public Overrides Function ToSingle() As Single
        Return MySingle
    End Function

    Public Overrides Function ToString() As String
        Return MySingle.ToString()
    End Function

    Public Overrides Function FromString(str As String) As Boolean
        ' On a failed parse TryParse sets the value to 0 and returns False.
        Return Single.TryParse(str, MySingle)
    End Function

    Public Overrides Function ToDouble() As Double
        Return MySingle
    End Function

End Class
