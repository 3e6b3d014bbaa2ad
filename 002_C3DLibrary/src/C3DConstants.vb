Imports System.Globalization

''' <summary>
''' Names and helpers shared by the C3D classes.
''' </summary>
Public Module C3DConstants
    ''' <summary>
    ''' Parallel arrays: the singular and plural POINT parameter names of each type group and the
    ''' unit a new group of that type gets (GetTypeGroupFromUnit).
    ''' </summary>
    Public ReadOnly C3D_TYPEGROUPS As String() = {"MARKER", "ANGLE", "FORCE", "MOMENT", "POWER"}
    Public ReadOnly C3D_TYPEGROUPS_PLURAL As String() = {"MARKERS", "ANGLES", "FORCES", "MOMENTS", "POWERS"}
    Public ReadOnly C3D_TYPEGROUPS_UNITS As String() = {"mm", "deg", "N", "Nmm", "W"}

    ''' <summary>
    ''' Parameters whose 1 and 2-byte values are read as unsigned: counts, frame numbers and blocks.
    ''' </summary>
    Public ReadOnly C3D_UnsignedParameters As String() = {"USED", "FRAMES", "DATA_START", "ACTUAL_START_FIELD", "ACTUAL_END_FIELD"}

    ''' <summary>
    ''' The description written for events added through C3DFile.AddEvent.
    ''' </summary>
    Public Const C3DAddedByProCalc As String = "Added by C3DLibrary"

    ''' <summary>
    ''' Values separated by spaces; inner arrays are written in brackets. Nothing gives "".
    ''' </summary>
    Public Function ObjectArrayToString(values As Object()) As String
        Return ArrayToString(values)
    End Function

    Public Function SingleArrayToString(values As Array) As String
        Return ArrayToString(values)
    End Function

    Public Function ShortArrayToString(values As Short()) As String
        Return ArrayToString(values)
    End Function

    Private Function ArrayToString(values As IEnumerable) As String
        If values Is Nothing Then Return ""
        Dim parts As New List(Of String)
        For Each v In values
            If TypeOf v Is Array Then
                parts.Add("[" & ArrayToString(v) & "]")
            ElseIf TypeOf v Is IFormattable Then
                parts.Add(DirectCast(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture))
            Else
                parts.Add(If(v, "").ToString())
            End If
        Next
        Return String.Join(" ", parts)
    End Function
End Module
