''' <summary>
''' Text value, always valid.
''' </summary>
<System.Diagnostics.DebuggerDisplay("Value = {MyString}")>
Public Class C3DString
    Inherits C3DType
    ''' <summary>
    ''' Holds the text exactly as given; neither constructor nor FromString checks it, so it can be
    ''' Nothing, and ToString then returns Nothing.
    ''' </summary>
    Private MyString As String

    Public Sub New(value As String)
        MyString = value
    End Sub

    Public Sub New(ByRef value As C3DType)
        ' Copies the other value's text once, at construction, so later changes to that object do
        ' not show up here.
        MyString = value.ToString
    End Sub

    Public Overrides Function IsValid() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Parses with the current culture and throws when the text is not a number.
    ''' </summary>
    Public Overrides Function ToSingle() As Single
        Dim Value As Single
        ' Single.TryParse uses the current culture, so which decimal separator is accepted depends
        ' on the machine's settings.
        If Single.TryParse(MyString, Value) Then Return Value
        ' Unlike the base class's arithmetic, which falls back to Unknown, a failed conversion
        ' here throws.
        Throw New Exception("FAILED TO CAST String TO Single: COULD NOT PARSE IN CLASS C3DString")
    End Function

    Public Overrides Function ToDouble() As Double
        Dim Value As Double
        If Double.TryParse(MyString, Value) Then Return Value
        Throw New Exception("FAILED TO CAST String TO Double: COULD NOT PARSE IN CLASS C3DString")
    End Function

    Public Overrides Function ToString() As String
        Return MyString
    End Function

    Public Overrides Function FromString(str As String) As Boolean
        ' Accepts any text, so this override never reports failure.
        MyString = str
        Return True
    End Function

End Class
