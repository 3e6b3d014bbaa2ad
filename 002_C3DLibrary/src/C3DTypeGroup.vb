''' <summary>
''' Tracks one point type group of a C3DFile: its singular and plural parameter names in the POINT
''' group, its unit and the labels it holds. One constructor loads an existing group from the file;
''' the other registers a new group from the C3DConstants tables. AddLabel keeps the local label
''' array and the file's label parameter in step, and Contains answers membership from the local
''' array.
''' </summary>
Public Class C3DTypeGroup
    Public MySingularName As String
    Public MyPluralName As String
    Public MyUnit As String
    Private MyLabels() As String = {}
    Private MyFile As C3DFile

    Public Sub New(ByVal singularName As String, ByVal pluralName As String, ByRef file As C3DFile)
        MyFile = file
        MySingularName = singularName
        MyPluralName = pluralName
        If MySingularName = "MODELEDMARKER" Then MySingularName = "MODELED_MARKER"
        If MyPluralName = "MODELEDMARKERS" Then MyPluralName = "MODELED_MARKERS"
        MyUnit = MyFile.GetParameterValue("POINT", MySingularName & "_UNITS", 0, "mm").ToString()


        'Gather the points in this typegroup
        Dim PartCount(1) As Integer
        Dim TotalPoints As Integer = 0
        Dim PartLength As Integer
        ' Counts labels across the base parameter and its numbered continuations. With parts of
        ' 255 and 10 under the plural name and its "2" form, the third probe returns 0 and
        ' TotalPoints is 265.
        Do
            PartLength = MyFile.GetParameterLength("POINT", MyPluralName & If(PartCount(0) <= 0, "", (PartCount(0) + 1).ToString()))
            TotalPoints = TotalPoints + PartLength
            If PartLength = 0 Then Exit Do
            PartCount(0) += 1
        Loop

        ReDim MyLabels(TotalPoints - 1)
        For i As Integer = 0 To TotalPoints - 1
            MyLabels(i) = MyFile.GetParameterValue("POINT", MyPluralName, i, "").ToString()
        Next
    End Sub

    'When this function is called the file did not have specific typegroup yet, so we need to add it
    Public Sub New(ByVal typeGroupIndex As Integer, ByRef file As C3DFile)
        MyFile = file
        MySingularName = C3DConstants.C3D_TYPEGROUPS(typeGroupIndex)
        MyPluralName = C3DConstants.C3D_TYPEGROUPS_PLURAL(typeGroupIndex)
        MyUnit = C3DConstants.C3D_TYPEGROUPS_UNITS(typeGroupIndex)
        ' The new group is recorded as a plural-singular pair in TYPE_GROUPS, and its unit is set
        ' at index {0, -1}.
        MyFile.AddParameterValue("POINT", "TYPE_GROUPS", New String() {MyPluralName, MySingularName})
        MyFile.SetParameterValue("POINT", MySingularName & "_UNITS", MyUnit, {0, -1})
    End Sub

    Public Sub AddLabel(ByVal label As String)
        'First check if did not already exists
        If Array.IndexOf(MyLabels, label) < 0 Then
            'Expand the array
            ReDim Preserve MyLabels(MyLabels.Length)
            MyLabels(MyLabels.Length - 1) = label
            MyFile.AddParameterValue("POINT", MyPluralName, label)
        End If
    End Sub

    Public ReadOnly Property Unit As String
        Get
            Return MyUnit
        End Get
    End Property

    Public Function Contains(ByVal label As String) As Boolean
        If MyLabels Is Nothing Then
            ReDim Preserve MyLabels(MyFile.GetParameterLength("POINT", MyPluralName) - 1)
            For i As Integer = 0 To MyLabels.Length - 1
                MyLabels(i) = MyFile.GetParameterValue("POINT", MyPluralName, i, "").ToString()
            Next
        End If
        Return Array.IndexOf(MyLabels, label) >= 0
    End Function
End Class
