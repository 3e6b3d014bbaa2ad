' Wraps one entry of the EVENT_CONTEXT parameter group in a C3DFile, exposing its icon id and
' display colour and writing both to XML.
Imports System.Drawing

Public Class C3DContext
    Inherits C3DBase

    Public Sub New(ByVal index As Integer(), ByRef file As C3DFile)
        MyBase.New(file, index, False)
    End Sub

    Friend Overrides Function Clone(index As Integer()) As C3DBase
        Return New C3DContext(index, MyFile)
    End Function

    Friend Overrides Function GroupName() As String
        Return "EVENT_CONTEXT"
    End Function

    Protected Overrides Function NameParamName() As String
        Return "LABELS"
    End Function

    Public ReadOnly Property IconID As Integer
        Get
            Return MyFile.GetParameterValue(GroupName, "ICON_IDS", MyIndex, -1)
        End Get
    End Property

    Public ReadOnly Property Colour As Color
        Get
            'Extract the RGB colour of the context
            Dim ColourValues() As Int16 = MyFile.GetParameterValue(GroupName, "COLOURS", MyIndex, Nothing)
            ' A context with no stored COLOURS entry shows as white; otherwise the first three
            ' values are used as red, green and blue, which Color.FromArgb requires to lie in 0 to
            ' 255.
            If ColourValues Is Nothing Then Return Color.White
            Return Color.FromArgb(ColourValues(0), ColourValues(1), ColourValues(2))
        End Get
    End Property

    Protected Overrides Function CreateXML() As XElement
        Return New XElement(<Context IconID=<%= IconID %> RGB=<%= Colour.ToArgb() %>/>)
    End Function
End Class
