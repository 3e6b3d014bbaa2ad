''' <summary>
''' Wraps one entry of the SUBJECTS parameter group of a C3DFile, named from NAMES, and reads the
''' subject's label prefix and marker set for XML output.
''' </summary>
Public Class C3DSubject
    Inherits C3DBase

    Public Sub New(ByVal index As Integer(), ByRef file As C3DFile)
        MyBase.New(file, index, False)
    End Sub

    Friend Overrides Function GroupName() As String
        Return "SUBJECTS"
    End Function

    Protected Overrides Function NameParamName() As String
        Return "NAMES"
    End Function

    Friend Overrides Function Clone(index As Integer()) As C3DBase
        Return New C3DSubject(index, MyFile)
    End Function

    Public ReadOnly Property LabelPrefix As String
        Get
            Return MyFile.GetParameterValue("SUBJECTS", "LABEL_PREFIXES", MyIndex, "").ToString()
        End Get
    End Property

    Public ReadOnly Property MarkerSet As String
        Get
            ' A subject without a stored marker set reports "?", while a missing label prefix
            ' reads as an empty string.
            Return MyFile.GetParameterValue("SUBJECTS", "MARKER_SETS", MyIndex, "?").ToString()
        End Get
    End Property

    Protected Overrides Function CreateXML() As XElement
        Return New XElement(<Subject MarkerSet=<%= MarkerSet %> LabelPrefix=<%= LabelPrefix %>/>)
    End Function
End Class
