''' <summary>
''' Tracks the axis-aligned minimum and maximum corners of the points passed to Expand. Both corners
''' start as occluded points holding the most extreme Single values, so each corner's IsValid stays
''' False until the first valid point arrives. Expand copies that first point into each corner, then
''' widens the corners axis by axis. Occluded points are ignored. Converting to a number throws, and
''' FromString rejects every input.
''' </summary>
<System.Diagnostics.DebuggerDisplay("Xmin = {MyMin.X}, Ymin = {MyMin.Y}, ZMin = {MyMin.Z}, Xmax = {MyMax.X}, Ymax = {MyMax.Y}, Zmax = {MyMax.Z}")>
Public Class C3DBoundingBox
    Inherits C3DType

    ''' <summary>
    ''' The occluded flag marks the corner as unset, and Expand replaces it wholesale on the first
    ''' valid point, so the MaxValue seed is never compared against.
    ''' </summary>
    Private MyMin As New C3DPoint(True, Single.MaxValue, Single.MaxValue, Single.MaxValue)
    Private MyMax As New C3DPoint(True, Single.MinValue, Single.MinValue, Single.MinValue)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the internal point itself, so calling SetX on it changes the box directly.
    ''' </summary>
    Public ReadOnly Property MinPoint As C3DPoint
        Get
            Return MyMin
        End Get
    End Property

    Public ReadOnly Property MaxPoint As C3DPoint
        Get
            Return MyMax
        End Get
    End Property

    Public Sub New(ByRef value As C3DType)
        Dim bb As C3DBoundingBox = TryCast(value, C3DBoundingBox)
        If bb IsNot Nothing Then
            ' Copies the other box's corners into new points, so later Expand calls on either box
            ' do not affect the other; a value that is not a box keeps the unset corners.
            MyMin = New C3DPoint(bb.MyMin)
            MyMax = New C3DPoint(bb.MyMax)
        End If
    End Sub

    Public Overrides Function IsValid() As Boolean
        Return True
    End Function

    Public Sub Expand(ByRef point As C3DPoint)
        If Not point.IsValid Then Exit Sub
        ' A first valid point becomes both corners exactly; for example, expanding by (1,2,3) and
        ' then by (0,5,1) gives min (0,2,1) and max (1,5,3).
        If Not MyMin.IsValid Then
            MyMin = New C3DPoint(point)
        Else
            If point.X < MyMin.X Then MyMin.SetX(point.X)
            If point.Y < MyMin.Y Then MyMin.SetY(point.Y)
            If point.Z < MyMin.Z Then MyMin.SetZ(point.Z)
        End If
        If Not MyMax.IsValid Then
            MyMax = New C3DPoint(point)
        Else
            If point.X > MyMax.X Then MyMax.SetX(point.X)
            If point.Y > MyMax.Y Then MyMax.SetY(point.Y)
            If point.Z > MyMax.Z Then MyMax.SetZ(point.Z)
        End If
    End Sub

    Public Overrides Function ToSingle() As Single
        Throw New Exception("FAILED TO CAST C3DBoundingBox TO Single")
    End Function

    Public Overrides Function ToDouble() As Double
        Throw New Exception("FAILED TO CAST C3DBoundingBox TO Double")
    End Function

    Public Overrides Function ToString() As String
        Return MyMin.ToString & " " & MyMax.ToString
    End Function

    Public Overrides Function FromString(str As String) As Boolean
        Return False
    End Function

End Class
