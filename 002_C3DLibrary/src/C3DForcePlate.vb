''' <summary>
''' Exposes one force plate from the FORCE_PLATFORM parameter group of a C3DFile. It reads the
''' plate's type, corners, origin and the analog channels the file assigns to it, and writes these
''' to XML.
''' </summary>
Public Class C3DForcePlate
    Inherits C3DBase

    Public Sub New(ByVal index As Integer(), ByRef file As C3DFile)
        MyBase.New(file, index, False)
        ' The group has no names parameter, so the name is built from the one-based position:
        ' index {0, 2} gives "Force plate 3".
        MyName = "Force plate " & (index(1) + 1).ToString()
    End Sub

    Friend Overrides Function Clone(index As Integer()) As C3DBase
        Return New C3DForcePlate(index, MyFile)
    End Function

    Friend Overrides Function GroupName() As String
        Return "FORCE_PLATFORM"
    End Function

    Protected Overrides Function NameParamName() As String
        Return ""
    End Function

    Public ReadOnly Property ZeroRange As Integer()
        Get
            ' Both elements come from the group-wide ZERO parameter at positions 0 and 1, not from
            ' this plate's index, with defaults 1 and 0.
            Return {MyFile.GetParameterValue("FORCE_PLATFORM", "ZERO", 0, 1), MyFile.GetParameterValue("FORCE_PLATFORM", "ZERO", 1, 0)}
        End Get
    End Property

    Protected Overrides Function CreateXML() As XElement
        Return New XElement(<ForcePlate Type=<%= PlateType %> Corners=<%= C3DConstants.SingleArrayToString(Corners) %> Origin=<%= C3DConstants.SingleArrayToString(Origin) %> ChannelIndices=<%= C3DConstants.ShortArrayToString(AnalogChannelIndices) %>/>)
    End Function


    Public ReadOnly Property Corners As Single(,)
        Get
            Return MyFile.GetParameterValue("FORCE_PLATFORM", "CORNERS", MyIndex, Nothing)
        End Get
    End Property

    Public ReadOnly Property Origin As Single()
        Get
            Return MyFile.GetParameterValue("FORCE_PLATFORM", "ORIGIN", MyIndex, Nothing)
        End Get
    End Property

    Public ReadOnly Property PlateType As Integer
        Get
            ' Type 2 is assumed when none is stored.
            Return MyFile.GetParameterValue("FORCE_PLATFORM", "TYPE", MyIndex, 2)
        End Get
    End Property

    Public ReadOnly Property AnalogChannelIndices As Short()
        Get
            Return MyFile.GetIndicesForPlate(MyIndex)
        End Get
    End Property
End Class
