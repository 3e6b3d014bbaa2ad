''' <summary>
''' Marks a missing value: IsValid is always False, FromString rejects input, and converting to
''' Single, Double or String throws.
''' </summary>
Public Class C3DUnknownValue
    Inherits C3DType

    Public Sub New()
    End Sub

    Public Overrides Function IsValid() As Boolean
        Return False
    End Function

    Public Overrides Function ToSingle() As Single
        Throw New Exception("ILLEGAL CAST TO Single FROM CLASS C3DUnknownValue")
    End Function

    Public Overrides Function ToDouble() As Double
        Throw New Exception("ILLEGAL CAST TO Double FROM CLASS C3DUnknownValue")
    End Function

    Public Overrides Function ToString() As String
        Throw New Exception("ILLEGAL CAST TO String FROM CLASS C3DUnknownValue")
    End Function

    Public Overrides Function FromString(str As String) As Boolean
        Return False
    End Function

End Class
