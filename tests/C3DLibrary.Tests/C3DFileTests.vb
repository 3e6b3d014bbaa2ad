Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports C3DLibrary
Imports Xunit

''' <summary>
''' Opening, reading, editing, saving and exporting through C3DFile, then the rules and error
''' paths they rest on. Every test writes its own file with C3DWriter.
''' </summary>
Public Class C3DFileTests
    Private Shared Function Open(path As String) As C3DFile
        Dim c3d As New C3DFile(path)
        Assert.True(c3d.IsValid, c3d.ErrorMessage)
        Return c3d
    End Function

    Private Shared Function Open(w As C3DWriter, name As String) As C3DFile
        Return Open(w.Write(C3DWriter.TempPath(name)))
    End Function

    Private Shared Function Reopen(c3d As C3DFile, name As String) As C3DFile
        Assert.True(c3d.SaveAs(C3DWriter.TempPath(name)), c3d.ErrorMessage)
        Return Open(C3DWriter.TempPath(name))
    End Function

    Private Shared Function Entity(x As XElement, list As String, name As String) As XElement
        Return x.Element(list).Elements().First(Function(e) e.@Name = name)
    End Function

    ' Opening a file reads its header, parameters and entity counts.
    <Fact>
    Public Sub Open_ReadsHeaderAndParameters()
        Dim c3d = Open(C3DWriter.Sample(), "open")
        Assert.Null(c3d.ErrorMessage)
        Assert.Equal({1, 10, 2}, {c3d.StartFrame, c3d.EndFrame, c3d.AnalogToVideoRatio})
        Assert.Equal(100.0F, c3d.VideoRate)
        Assert.Equal({3, 2, 3, 3, 1, 2, 1}, {c3d.TrajectoryCount, c3d.AnalogChannelCount, c3d.EventCount, c3d.ContextCount, c3d.SubjectCount, c3d.ParameterCount, c3d.ForceplateCount})
        Assert.Equal(3, c3d.GetParameterLength("POINT", "LABELS"))
        Assert.Equal("RASI", CStr(c3d.GetParameterValue("POINT", "LABELS", 1, "")))
        Assert.Equal("none", CStr(c3d.GetParameterValue("POINT", "NOPE", 0, "none")))
        Assert.Equal("Pat", c3d.SubjectNames)
    End Sub

    ' Trajectories by label, index and time, with occluded frames and units.
    <Fact>
    Public Sub Trajectories_ReadByLabelIndexAndTime()
        Dim c3d = Open(C3DWriter.Sample(), "trajectories")
        Dim lasi = c3d.GetTrajectory("LASI"), rasi = c3d.GetTrajectory(1)
        Assert.Same(lasi, c3d.GetTrajectory(0))
        Assert.False(c3d.GetTrajectory("NOPE").IsValid)
        Dim p = lasi.GetPointAt(3)
        Assert.Equal({30.0F, 23.0F, 30.0F}, {p.X, p.Y, p.Z})
        Assert.Equal(25.0F, lasi.GetValueAt(0.015F, EC3DTrajectoryComponent.X).ToSingle(), 3)
        Assert.Equal(0.2F, lasi.GetValueAt(0, EC3DTrajectoryComponent.Redisual).ToSingle(), 3)
        Assert.Equal({-30.0F, Single.NaN, Single.NaN, -60.0F}, rasi.GetValuesBetweenAsSingle(0.02F, 0.05F, EC3DTrajectoryComponent.X))
        Assert.Equal({True, False, False, True}, rasi.GetValuesBetween(0.02F, 0.05F, EC3DTrajectoryComponent.Y).Select(Function(v) v.IsValid()))
        Assert.Equal({2, 10}, {rasi.FirstValidFrame, rasi.LastValidFrame})
        Assert.Equal({"mm", "deg"}, {rasi.Unit, c3d.GetTrajectory("LKneeAngles").Unit})
        Assert.Equal("deg", c3d.GetTypeGroup("LKneeAngles").Unit)
    End Sub

    ' Events by index, context and label, and the contexts themselves.
    <Fact>
    Public Sub Events_AndContexts()
        Dim c3d = Open(C3DWriter.Sample(), "events")
        Dim e = c3d.GetEvent(0)
        Assert.Equal({"0.02", "Foot Strike", "Left", "Pat"}, {e.Time.ToString(Globalization.CultureInfo.InvariantCulture), e.Label, e.Context.Name, e.Subject.Name})
        Assert.Null(c3d.GetEvent(3))
        Assert.Equal({0.02F, 0.08F}, c3d.GetEvents("Left", "Foot Strike"))
        Assert.Empty(c3d.GetEvents("Right", "Foot Strike"))
        Assert.Equal(New Single(,) {{0.02F, 0.05F}}, c3d.GetEventPairs("Left", "Foot Strike", "Left", "Foot Off"))
        Dim right = c3d.GetContext("Right")
        Assert.Equal(1, right.IconID)
        Assert.Equal(Color.FromArgb(0, 255, 0).ToArgb(), right.Colour.ToArgb())
        Assert.False(c3d.GetContext("Nowhere").IsValid)
    End Sub

    ' Subjects, analog channels and force plates.
    <Fact>
    Public Sub Subjects_AnalogChannels_ForcePlates()
        Dim c3d = Open(C3DWriter.Sample(), "entities")
        Dim s = c3d.GetSubject("Pat")
        Assert.Equal({"PlugInGait", ""}, {s.MarkerSet, s.LabelPrefix})
        Assert.False(c3d.GetSubject("Nobody").IsValid)
        Assert.Same(c3d.GetAnalogChannel("Fx"), c3d.GetAnalogChannel(1))
        Assert.False(c3d.GetAnalogChannel("Fy").IsValid)
        Dim x = c3d.SaveAsXML()
        Assert.Equal("0 10 20 30", String.Join(" ", Entity(x, "AnalogChannels", "Fz").Value.Split(" "c).Take(4)))
        Assert.Equal("0 -2 -4 -6", String.Join(" ", Entity(x, "AnalogChannels", "Fx").Value.Split(" "c).Take(4)))
        Dim fp = c3d.GetForceplate(0)
        Assert.Equal(2, fp.PlateType)
        Assert.Equal(500.0F, fp.Corners(1, 0))
        Assert.Equal({1.0F, 2.0F, -40.0F}, fp.Origin)
        Assert.Equal(New Short() {1, 2, 3, 4, 5, 6}, fp.AnalogChannelIndices)
    End Sub

    ' Analysis parameters are read and set; a side is read back with its space
    ' ("Left Step Length").
    <Fact>
    Public Sub AnalysisParameters_GetAndSet()
        Dim c3d = Open(C3DWriter.Sample(), "analysis")
        Assert.Equal({"Left Step Length", "Cadence"}, c3d.GetParameterNames("Pat"))
        Assert.Equal(0.6F, c3d.GetParameter("Left Step Length", "Pat").Value)
        c3d.SetParameter(New C3DParamTransferClass("Right Step Length", "Pat", "m", 0.62F))
        c3d.SetParameter(New C3DParamTransferClass("Cadence", "Pat", "steps/min", 112))
        Assert.Equal({"Left Step Length", "Cadence", "Right Step Length"}, c3d.GetParameterNames("Pat"))
        Assert.Equal(112.0F, c3d.GetParameter("Cadence", "Pat").Value)
        Assert.Equal("m", c3d.GetParameter("Right Step Length", "Pat").Unit)
    End Sub

    ' Added events and trajectories are saved; SetTrajectory places data from startFrame on, and
    ' Save writes the added event's byte flag into the file's 2-byte GENERIC_FLAGS.
    <Fact>
    Public Sub AddEventAndSetTrajectory_AreSaved()
        Dim c3d = Open(C3DWriter.Sample(), "added")
        Assert.True(c3d.AddEvent(New C3DAddEvent(0.06F, "Right", "Foot Strike")))
        Assert.False(c3d.AddEvent(New C3DAddEvent(0.06F, "Right", "Foot Strike")))
        c3d.SetTrajectory("LTOE", "mm", 3, {1, 2, 3}, {4, 5, 6}, {7, 8, 9}, {0, 0, 0})
        Dim re = Reopen(c3d, "addedsaved")
        Assert.Equal({0.06F}, re.GetEvents("Right", "Foot Strike"))
        Assert.Equal(4, re.TrajectoryCount)
        Dim toe = re.GetTrajectory("LTOE")
        Assert.Equal({3, 5}, {toe.FirstValidFrame, toe.LastValidFrame})
        Assert.Equal("2 5 8", toe.GetPointAt(4).ToString())
    End Sub

    ' SaveAs reopens the same data; integer files are saved as floats, and residuals keep their
    ' value.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub SaveAs_ReopensSameData(floating As Boolean)
        Dim c3d = Open(C3DWriter.Sample(floating), "resave")
        Dim before = c3d.SaveAsXML()
        Dim after = Reopen(c3d, "resaved").SaveAsXML()
        For Each part In {"Subjects", "Contexts", "Events", "Trajectories", "AnalogChannels", "ForcePlates", "Parameters"}
            Assert.Equal(before.Element(part).ToString(), after.Element(part).ToString())
        Next
    End Sub

    ' The XML export of the entities and of the parameters no entity reads.
    <Fact>
    Public Sub SaveAsXML_ExportsEntitiesAndUnreadParameters()
        Dim x = Open(C3DWriter.Sample(), "xmlexport").SaveAsXML()
        Assert.Equal({"xmlexport.c3d", "100", "200", "1", "10"}, {x.@SourceC3D, x.@VideoRate, x.@AnalogRate, x.@StartFrame, x.@EndFrame})
        Assert.Equal("3", x.Element("Trajectories").@Elements)
        Dim lasi = Entity(x, "Trajectories", "LASI")
        Assert.Equal({"mm", "Pat", "10 20 30 40 50 60 70 80 90 100"}, {lasi.@Unit, lasi.@Subject, lasi.Element("X").Value})
        Assert.Equal("Foot Off", Entity(x, "Events", "Foot Off").@Label)
        Assert.Equal("0.6", Entity(x, "Parameters", "Left Step Length").@Value)
        Dim manufacturer = x.Elements("GROUP").Single(Function(g) g.@Name = "MANUFACTURER")
        Assert.Equal("C3DWriter", manufacturer.Element("PARAM").@Value)
        Assert.DoesNotContain(x.Elements("GROUP").Elements("PARAM"), Function(p) p.@Name = "ACTUAL_START_FIELD")
    End Sub

    ' Arithmetic on points and values read from a file, and the bounding box.
    <Fact>
    Public Sub ValueArithmetic_OnFileValues()
        Dim c3d = Open(C3DWriter.Sample(), "arithmetic")
        Dim lasi = c3d.GetTrajectory("LASI"), rasi = c3d.GetTrajectory("RASI")
        Assert.Equal("0 13.5 30", ((lasi.GetPointAt(2) + rasi.GetPointAt(2)) / 2).ToString())
        Assert.False((lasi.GetPointAt(4) - rasi.GetPointAt(4)).IsValid())
        Dim d = lasi.GetValueAt(0.01F, EC3DTrajectoryComponent.X) - rasi.GetValueAt(0.01F, EC3DTrajectoryComponent.X)
        Assert.Equal(80.0F, (d * 2.0).ToSingle())
        Assert.False((lasi.GetPointAt(2) + d).IsValid())
        Dim bb As New C3DBoundingBox()
        For i As Integer = 0 To c3d.TrajectoryCount - 1
            c3d.GetTrajectory(i).ExpandBoundingBox(bb)
        Next
        Assert.Equal("-100 5 30 100 30 30", bb.ToString())
        Dim text As New C3DString("a")
        Assert.True(text.FromString("b"))
        Assert.Equal("b", text.ToString())
    End Sub

    <Fact>
    Public Sub Open_MissingFile_IsInvalidWithMessage()
        Dim c3d As New C3DFile(C3DWriter.TempPath("missing"))
        Assert.False(c3d.IsValid)
        Assert.Contains("File does not exist!", c3d.ErrorMessage)
    End Sub

    <Fact>
    Public Sub Open_SecondHeaderByteNot80_IsInvalidWithoutMessage()
        Dim path = C3DWriter.Sample().Write(C3DWriter.TempPath("not80"))
        Dim b = File.ReadAllBytes(path)
        b(1) = 81
        File.WriteAllBytes(path, b)
        Dim c3d As New C3DFile(path)
        Assert.False(c3d.IsValid)
        Assert.Null(c3d.ErrorMessage)
        Assert.Equal("INVALID", c3d.SaveAsXML().Name.LocalName)
    End Sub

    ' The header word or float at offset is changed so that the parameter no longer agrees.
    <Theory>
    <InlineData(8, False, 11, "TRIAL:ACTUAL_END_FIELD")>
    <InlineData(12, True, -0.2, "POINT:SCALE")>
    <InlineData(16, False, 9, "POINT:DATA_START")>
    <InlineData(20, True, 50, "POINT:RATE")>
    Public Sub Open_ParameterDisagreesWithHeader_IsInvalid(offset As Integer, isFloat As Boolean, value As Single, param As String)
        Dim path = C3DWriter.Sample().Write(C3DWriter.TempPath("header"))
        Dim b = File.ReadAllBytes(path)
        Dim v As Byte() = If(isFloat, BitConverter.GetBytes(value), BitConverter.GetBytes(CUShort(value)))
        v.CopyTo(b, offset)
        File.WriteAllBytes(path, b)
        Dim c3d As New C3DFile(path)
        Assert.False(c3d.IsValid)
        Assert.Contains(param, c3d.ErrorMessage)
    End Sub

    ' DEC floats and big-endian MIPS words and floats, with the frames read after a PC file is
    ' opened: each file keeps its own format.
    <Theory>
    <InlineData(True, False, True)>
    <InlineData(False, True, True)>
    <InlineData(False, True, False)>
    Public Sub Open_DecAndMipsFiles_ReadValues(dec As Boolean, mips As Boolean, floating As Boolean)
        Dim c3d = Open(C3DWriter.Sample(floating, dec, mips), "format")
        Open(C3DWriter.Sample(), "formatpc")
        Assert.Equal({1, 10, 2}, {c3d.StartFrame, c3d.EndFrame, c3d.AnalogToVideoRatio})
        Assert.Equal(100.0F, c3d.VideoRate)
        Assert.Equal("30 23 30", c3d.GetTrajectory("LASI").GetPointAt(3).ToString())
        Assert.Equal(0.08F, c3d.GetEvent(2).Time)
        Assert.Equal(-40.0F, c3d.GetForceplate(0).Origin(2))
        Assert.Equal(New Short() {1, 2, 3, 4, 5, 6}, c3d.GetForceplate(0).AnalogChannelIndices)
        Assert.Equal("0 -2 -4 -6", String.Join(" ", Entity(c3d.SaveAsXML(), "AnalogChannels", "Fx").Value.Split(" "c).Take(4)))
    End Sub

    ' Events are kept in time order; a start pairs with the next end, and equal start and end chain.
    <Fact>
    Public Sub EventPairs_FollowTimeOrder()
        Dim c3d = Open(C3DWriter.Sample(), "pairs")
        c3d.AddEvent(New C3DAddEvent(0.09F, "Left", "Foot Strike"))
        c3d.AddEvent(New C3DAddEvent(0.01F, "Left", "Foot Off"))
        Assert.Equal({0.01F, 0.02F, 0.05F, 0.08F, 0.09F}, Enumerable.Range(0, 5).Select(Function(i) c3d.GetEvent(i).Time))
        Assert.Equal(New Single(,) {{0.02F, 0.08F}, {0.08F, 0.09F}}, c3d.GetEventPairs("Left", "Foot Strike", "Left", "Foot Strike"))
        Assert.Equal(New Single(,) {{0.02F, 0.05F}}, c3d.GetEventPairs("Left", "Foot Strike", "Left", "Foot Off"))
    End Sub

    ' A unit listed in C3D_TYPEGROUPS_UNITS makes a new type group that is saved; any other unit
    ' falls back to POINT:UNITS.
    <Fact>
    Public Sub TypeGroups_FollowUnits()
        Dim c3d = Open(C3DWriter.Sample(), "units")
        Dim ten = Enumerable.Repeat(1.0F, 10).ToArray()
        c3d.SetTrajectory("LHipForce", "N", 1, ten, ten, ten, ten)
        c3d.SetTrajectory("Odd", "furlong", 1, ten, ten, ten, ten)
        Dim re = Reopen(c3d, "unitssaved")
        Assert.Equal({"N", "mm", "deg"}, {re.GetTrajectory("LHipForce").Unit, re.GetTrajectory("Odd").Unit, re.GetTrajectory("LKneeAngles").Unit})
        Assert.Equal("N", re.GetTypeGroupFromUnit("N").Unit)
    End Sub

    ' A name length byte above 128 marks a locked group or parameter; Save keeps the mark.
    <Fact>
    Public Sub LockedNames_AreReadAndSaved()
        Dim w = C3DWriter.Sample()
        w.LockGroup("TRIAL")
        w.RawParameter("TRIAL", "LOCKED_INFO", 2, {}, BitConverter.GetBytes(7S), locked:=True)
        Dim c3d = Open(w, "locked")
        Assert.Equal(7, CInt(c3d.GetParameterValue("TRIAL", "LOCKED_INFO", 0, 0)))
        Reopen(c3d, "lockedsaved")
        Dim b = File.ReadAllBytes(C3DWriter.TempPath("lockedsaved"))
        Dim at = Function(s As String) IndexOf(b, Encoding.ASCII.GetBytes(s))
        Assert.Equal({256 - 5, 256 - 11}, {CInt(b(at("TRIAL") - 2)), CInt(b(at("LOCKED_INFO") - 2))})
    End Sub

    Private Shared Function IndexOf(b As Byte(), s As Byte()) As Integer
        For i As Integer = 0 To b.Length - s.Length
            If b.Skip(i).Take(s.Length).SequenceEqual(s) Then Return i
        Next
        Return -1
    End Function

    ' 1 and 2-byte values are unsigned only for the names in C3D_UnsignedParameters; Save writes
    ' them back as read.
    <Theory>
    <InlineData("FRAMES", 2, 40000)>
    <InlineData("GAPS", 2, -25536)>
    <InlineData("USED", 1, 200)>
    <InlineData("FLAGS", 1, -56)>
    Public Sub UnsignedParameters_ReadByName(name As String, size As Byte, expected As Integer)
        Dim w = C3DWriter.Sample()
        w.RawParameter("TRIAL", name, size, {}, BitConverter.GetBytes(CUShort(If(size = 1, 200, 40000))).Take(size).ToArray())
        Dim c3d = Open(w, "unsigned")
        Assert.Equal(expected, CInt(c3d.GetParameterValue("TRIAL", name, 0, 0)))
        Assert.Equal(expected, CInt(Reopen(c3d, "unsignedsaved").GetParameterValue("TRIAL", name, 0, 0)))
    End Sub

    ' Save adds the ANALOG, EVENT and ANALYSIS groups with USED to a section that ends just before a
    ' block boundary; the frames must still start at the block the header gives.
    <Fact>
    Public Sub Save_GrowingParameterSection_KeepsDataStart()
        Dim w As New C3DWriter()
        w.Point("LASI", 1, 2, 3, 0, 4, 5, 6, 0)
        ' The first Write adds the POINT entries; two byte-array fillers (13 bytes each plus their
        ' values) then bring the section to 500 bytes past a block boundary.
        w.Write(C3DWriter.TempPath("grow"))
        Dim need As Integer = (500 - w.ParameterSection(0).Length Mod 512 + 512) Mod 512 - 2 * 13
        w.RawParameter("POINT", "FILL1", 1, {200}, New Byte(199) {})
        w.RawParameter("POINT", "FILL2", 1, {CByte(need - 200)}, New Byte(need - 201) {})
        Dim c3d = Open(w, "grow")
        Dim re = Reopen(c3d, "growsaved")
        Assert.Equal("4 5 6", re.GetTrajectory("LASI").GetPointAt(2).ToString())
    End Sub

    ' Next to an occluded frame or before the first frame there is no value to interpolate.
    <Fact>
    Public Sub GetValueAt_NextToOccludedOrBeforeFirstFrame_IsUnknown()
        Dim c3d = Open(C3DWriter.Sample(), "valueat")
        Assert.False(c3d.GetTrajectory("RASI").GetValueAt(0.025F, EC3DTrajectoryComponent.X).IsValid())
        Assert.False(c3d.GetTrajectory("LASI").GetValueAt(-0.005F, EC3DTrajectoryComponent.X).IsValid())
    End Sub

    ' Descriptions are measured in bytes, so multi-byte characters keep the record offsets.
    <Fact>
    Public Sub Save_NonAsciiDescriptions_KeepsOffsets()
        Dim w = C3DWriter.Sample()
        w.GroupDescriptions("POINT") = "Punkte für Größen"
        w.RawParameter("POINT", "UNITS", 255, {16, 1}, Encoding.ASCII.GetBytes("mm".PadRight(16)), "Maßeinheit")
        Dim re = Reopen(Open(w, "utf8"), "utf8saved")
        Dim point = re.SaveAsXML().Elements("GROUP").Single(Function(g) g.@Name = "POINT")
        Assert.Equal("Punkte für Größen", point.@Description)
        Assert.Equal("Maßeinheit", point.Elements("PARAM").Single(Function(p) p.@Name = "UNITS").@Description)
        Assert.Equal("20 22 30", re.GetTrajectory("LASI").GetPointAt(2).ToString())
    End Sub

    ' The example program prints the summary and XML of a file made here; the file is left in the
    ' test output folder as sample.c3d for running the example by hand.
    <Fact>
    Public Sub Example_PrintsSampleFile()
        Dim path = C3DWriter.Sample().Write(IO.Path.Combine(AppContext.BaseDirectory, "sample.c3d"))
        Dim out As New StringWriter(), stdout = Console.Out
        Console.SetOut(out)
        Try
            Assert.Equal(0, C3DExample.Program.Main({path}))
        Finally
            Console.SetOut(stdout)
        End Try
        Assert.Contains("Trajectories (3): LASI, RASI, LKneeAngles", out.ToString())
        Assert.Contains("0.020 s  Left Foot Strike", out.ToString())
        Assert.Contains("<XML3D SourceC3D=""sample.c3d""", out.ToString())
    End Sub
End Class
