''' <summary>
''' Holds a 3D coordinate in a three-element Single array plus an occlusion flag, and IsValid is
''' simply the inverse of that flag. Adding or subtracting another point works per component, and
''' the result is occluded if either operand is. Scaling by a Double keeps the flag unchanged.
''' ToString prints OCCLUDED instead of coordinates for occluded points, and converting to a scalar
''' always throws.
''' </summary>
<System.Diagnostics.DebuggerDisplay("Occluded = {MyIsOccluded}, X = {MyPt(0)}, Y = {MyPt(1)}, Z = {MyPt(2)}")>
Public Class C3DPoint
    Inherits C3DType
    ''' <summary>
    ''' Index 0 is X, 1 is Y and 2 is Z; the accessors and setters all rely on this order.
    ''' </summary>
    Private MyPt(2) As Single
    Private MyIsOccluded As Boolean

    ''' <summary>
    ''' Occluded at the origin, so it reports IsValid False.
    ''' </summary>
    Public Shared UnknownPoint As New C3DPoint(True, 0, 0, 0)

    Public Sub New(occluded As Boolean, x As Single, y As Single, z As Single)
        MyIsOccluded = occluded
        MyPt(0) = x
        MyPt(1) = y
        MyPt(2) = z
    End Sub

    ''' <summary>
    ''' Any other C3DType, or Nothing, leaves the point at 0,0,0 and not occluded.
    ''' </summary>
    Public Sub New(ByRef point As C3DType)
        Dim p As C3DPoint = TryCast(point, C3DPoint)
        If p IsNot Nothing Then
            MyPt(0) = p.MyPt(0)
            MyPt(1) = p.MyPt(1)
            MyPt(2) = p.MyPt(2)
            MyIsOccluded = p.MyIsOccluded
        End If
    End Sub

    ''' <summary>
    ''' Only 0, 1 and 2 are legal; any other index raises an index-out-of-range exception.
    ''' </summary>
    Public Function GetValue(comp As Integer) As Single
        Return MyPt(comp)
    End Function

    Public Sub SetX(newX As Single)
        MyPt(0) = newX
    End Sub

    Public Sub SetY(newY As Single)
        MyPt(1) = newY
    End Sub

    Public Sub SetZ(newZ As Single)
        MyPt(2) = newZ
    End Sub

    Public Overrides ReadOnly Property X As Single
        Get
            Return MyPt(0)
        End Get
    End Property
    Public Overrides ReadOnly Property Y As Single
        Get
            Return MyPt(1)
        End Get
    End Property
    Public Overrides ReadOnly Property Z As Single
        Get
            Return MyPt(2)
        End Get
    End Property

    Public Overrides Function FromString(str As String) As Boolean

    End Function

    Public Overrides Function IsValid() As Boolean
        Return Not MyIsOccluded
    End Function

    Public Overrides Function ToSingle() As Single
        Throw New Exception("FAILED TO CAST C3DPoint TO C3DSingle in class C3DPoint")
    End Function

    Public Overrides Function ToDouble() As Double
        Throw New Exception("FAILED TO CAST C3DPoint TO C3DDouble in class C3DPoint")
    End Function

    Public Overrides Function ToString() As String
        If MyIsOccluded Then Return "OCCLUDED"
        Return C3DConstants.SingleArrayToString(MyPt)
    End Function

    Protected Overrides Function Plus(ByRef other As C3DType) As C3DType
        If TypeOf other Is C3DPoint Then
            Dim o As C3DPoint = CType(other, C3DPoint)
            ' Occlusion propagates: (1,2,3) plus an occluded (1,1,1) gives an occluded (2,3,4).
            Return New C3DPoint(MyIsOccluded Or o.MyIsOccluded, MyPt(0) + o.MyPt(0), MyPt(1) + o.MyPt(1), MyPt(2) + o.MyPt(2))
        Else
            Return MyBase.Plus(other)
        End If
    End Function

    Protected Overrides Function Minus(ByRef other As C3DType) As C3DType
        If TypeOf other Is C3DPoint Then
            Dim o As C3DPoint = CType(other, C3DPoint)
            Return New C3DPoint(MyIsOccluded Or o.MyIsOccluded, MyPt(0) - o.MyPt(0), MyPt(1) - o.MyPt(1), MyPt(2) - o.MyPt(2))
        Else
            Return MyBase.Minus(other)
        End If
    End Function

    Protected Overrides Function Mult(ByRef d As Double) As C3DType
        Return New C3DPoint(MyIsOccluded, MyPt(0) * d, MyPt(1) * d, MyPt(2) * d)
    End Function

    Protected Overrides Function Div(ByRef d As Double) As C3DType
        ' Division follows floating-point rules, so dividing by 0 yields infinities or NaN rather
        ' than throwing.
        Return New C3DPoint(MyIsOccluded, MyPt(0) / d, MyPt(1) / d, MyPt(2) / d)
    End Function

End Class
