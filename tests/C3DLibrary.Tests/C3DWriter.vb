Imports System.IO
Imports System.Text

''' <summary>
''' Writes small C3D files as the library reads them: a 512-byte header block, the parameter
''' section from block 2 (groups, each followed by its parameters) and then the frames, all in
''' 512-byte blocks. Points are X, Y, Z and the residual word per frame; analog samples follow
''' per sub-frame and channel. Floats are PC or, with Dec, DEC format; with Mips, words and floats
''' are big-endian.
''' </summary>
Public Class C3DWriter
    ''' <summary>
    ''' Builds small C3D files in memory from points, analog samples and raw parameter records, then
    ''' lays them out on disk. Point, Analog and the parameter methods only collect data, and Write
    ''' turns it into a file: it fills in any missing POINT and ANALOG entries, sizes the parameter
    ''' section to find DATA_START, then writes the header, the parameters and the frames. Word and
    ''' EncodeFloat read Floating, Dec and Mips at the moment they are called, so those flags must
    ''' be set before any parameter is added. MyGroups order decides each group's ID, which
    ''' ParameterSection writes into every parameter record as it emits it.
    ''' </summary>
    Public Floating As Boolean = True
    ''' <summary>
    ''' With both Dec and Mips set, EncodeFloat and Word follow Mips, but the processor byte in
    ''' ParameterSection follows Dec.
    ''' </summary>
    Public Dec As Boolean = False
    Public Mips As Boolean = False
    ''' <summary>
    ''' Floating files store -Scale in POINT:SCALE and the header, so a negative scale marks float
    ''' frames. Integer files store coordinates divided by Scale, so 23 becomes the word 230.
    ''' </summary>
    Private Const Scale As Single = 0.1F
    Private Const Rate As Single = 100
    Private Const FirstFrame As Short = 1
    ''' <summary>
    ''' Analog samples written per frame for each channel; with 0, analog channels get labels but no
    ''' frame data.
    ''' </summary>
    Public Ratio As Short = 0
    ''' <summary>
    ''' Left at 0 until the first Point call sets it, unless a caller sets it first.
    ''' </summary>
    Public Frames As Integer = 0
    Public GroupDescriptions As New Dictionary(Of String, String)
    Private ReadOnly MyGroups As New List(Of String)
    Private ReadOnly MyLocked As New List(Of String)
    ''' <summary>
    ''' Each entry is a complete parameter record; its second byte is a placeholder for the group
    ''' ID.
    ''' </summary>
    Private ReadOnly MyParams As New List(Of (Group As String, Name As String, Bytes As Byte()))
    Private ReadOnly MyPoints As New List(Of (Label As String, XYZR As Single()))
    Private ReadOnly MyAnalog As New List(Of (Label As String, Samples As Single()))

    ''' <summary>
    ''' Frames of x, y, z and residual word; the frame count follows the first point.
    ''' </summary>
    Public Sub Point(label As String, ParamArray xyzr As Single())
        MyPoints.Add((label, xyzr))
        ' Forty values give 10 frames; later points are not checked against this count.
        If Frames = 0 Then Frames = xyzr.Length \ 4
    End Sub

    Public Sub Analog(label As String, ParamArray samples As Single())
        MyAnalog.Add((label, samples))
    End Sub

    Public Sub LockGroup(name As String)
        MyLocked.Add(name)
    End Sub

    ''' <summary>
    ''' A parameter given again replaces the earlier one in its place.
    ''' </summary>
    Public Sub RawParameter(group As String, name As String, size As Byte, dims As Byte(), data As Byte(), Optional desc As String = "", Optional locked As Boolean = False)
        ' A group's first use fixes its position, and ParameterSection numbers groups from that
        ' position.
        If Not MyGroups.Contains(group) Then MyGroups.Add(group)
        Dim n As Byte() = Encoding.UTF8.GetBytes(name), d As Byte() = Encoding.UTF8.GetBytes(desc)
        Dim m As New MemoryStream()
        ' A locked name stores its length as 256 minus the length, so "TRIAL" gives 251.
        m.WriteByte(If(locked, CByte(256 - n.Length), CByte(n.Length)))
        m.WriteByte(0) ' group ID, set when written
        m.Write(n, 0, n.Length)
        ' The offset to the next record counts this word (2), size, dimension count and
        ' description length (1 each), plus the dimensions, data and description bytes.
        m.Write(Word(5 + dims.Length + data.Length + d.Length), 0, 2)
        m.WriteByte(size)
        m.WriteByte(CByte(dims.Length))
        m.Write(dims, 0, dims.Length)
        m.Write(data, 0, data.Length)
        m.WriteByte(CByte(d.Length))
        m.Write(d, 0, d.Length)
        Dim i As Integer = MyParams.FindIndex(Function(p) p.Group = group AndAlso p.Name = name)
        ' Replacing in place keeps the record order, so group layout and file offsets stay stable.
        If i < 0 Then MyParams.Add((group, name, m.ToArray())) Else MyParams(i) = (group, name, m.ToArray())
    End Sub

    ''' <summary>
    ''' Strings padded to the longest (at least 16); inner &gt; 0 makes a 2-D parameter.
    ''' </summary>
    Public Sub StringParameter(group As String, name As String, values As String(), Optional inner As Integer = 0)
        ' Width is the longest value in UTF-8 bytes, never below 16.
        Dim w As Integer = Math.Max(16, values.Max(Function(v) Encoding.UTF8.GetByteCount(v)))
        Dim data = values.SelectMany(Function(v) Encoding.UTF8.GetBytes(v.PadRight(w))).ToArray()
        ' With inner, the dimensions become width, inner, rows; the four TYPE_GROUPS strings with
        ' inner 2 give {16, 2, 2}.
        RawParameter(group, name, 255, If(inner > 0, {CByte(w), CByte(inner), CByte(values.Length \ inner)}, {CByte(w), CByte(values.Length)}), data)
    End Sub

    Public Sub IntegerParameter(group As String, name As String, ParamArray values As Short())
        RawParameter(group, name, 2, {CByte(values.Length)}, values.SelectMany(Function(v) Word(v)).ToArray())
    End Sub

    Public Sub FloatParameter(group As String, name As String, dims As Byte(), ParamArray values As Single())
        RawParameter(group, name, 4, dims, values.SelectMany(Function(v) EncodeFloat(v)).ToArray())
    End Sub

    ''' <summary>
    ''' A float as stored: PC, DEC (16-bit halves swapped, exponent 2 higher) or MIPS (bytes reversed).
    ''' </summary>
    Public Function EncodeFloat(v As Single) As Byte()
        If Mips Then Return BitConverter.GetBytes(v).Reverse().ToArray()
        If Not Dec OrElse v = 0 Then Return BitConverter.GetBytes(v)
        ' Multiplying by 4 raises the exponent by 2 before the 16-bit halves are swapped; zero
        ' returns above and is never scaled.
        Dim b As Byte() = BitConverter.GetBytes(v * 4)
        Return {b(2), b(3), b(0), b(1)}
    End Function

    ''' <summary>
    ''' A 16-bit word as stored: low byte first, or high byte first with Mips.
    ''' </summary>
    Public Function Word(v As Integer) As Byte()
        ' Masking lets negative values such as -1 be stored as the word 65535.
        Dim b As Byte() = BitConverter.GetBytes(CUShort(v And &HFFFF))
        Return If(Mips, b.Reverse().ToArray(), b)
    End Function

    ''' <summary>
    ''' Adds the POINT and ANALOG entries the data needs unless given, then writes.
    ''' </summary>
    Public Function Write(path As String) As String
        ' Entries the caller already gave are kept, so a test can override any of them.
        Dim add = Sub(g As String, n As String, size As Byte, data As Byte())
                      If Not MyParams.Exists(Function(p) p.Group = g AndAlso p.Name = n) Then RawParameter(g, n, size, {}, data)
                  End Sub
        add("POINT", "USED", 2, Word(MyPoints.Count))
        add("POINT", "SCALE", 4, EncodeFloat(If(Floating, -Scale, Scale)))
        add("POINT", "RATE", 4, EncodeFloat(Rate))
        ' A placeholder of the final size, so the section length used for dataStart already
        ' includes it.
        add("POINT", "DATA_START", 2, {0, 0})
        If MyPoints.Count > 0 AndAlso Not MyParams.Exists(Function(p) p.Name = "LABELS" AndAlso p.Group = "POINT") Then StringParameter("POINT", "LABELS", MyPoints.Select(Function(p) p.Label).ToArray())
        If MyAnalog.Count > 0 Then
            add("ANALOG", "USED", 2, Word(MyAnalog.Count))
            If Not MyParams.Exists(Function(p) p.Name = "LABELS" AndAlso p.Group = "ANALOG") Then StringParameter("ANALOG", "LABELS", MyAnalog.Select(Function(p) p.Label).ToArray())
        End If
        ' Block 1 is the header and parameters start at block 2; a 1100-byte section needs 3
        ' blocks, so dataStart is 2 + 3 = 5.
        Dim dataStart As Integer = 2 + (ParameterSection(0).Length + 511) \ 512
        ' The rewrite keeps the record's length, so the computed section size stays correct.
        RawParameter("POINT", "DATA_START", 2, {}, Word(dataStart))

        Dim f As New MemoryStream()
        Dim header(511) As Byte
        ' Byte 0 points at block 2 for the parameters; byte 1 is the 80 the reader checks.
        header(0) = 2 : header(1) = 80
        Word(MyPoints.Count).CopyTo(header, 2)
        ' The header's analog word is channels times samples per frame.
        Word(MyAnalog.Count * Ratio).CopyTo(header, 4)
        Word(FirstFrame).CopyTo(header, 6)
        Word(FirstFrame + Frames - 1).CopyTo(header, 8)
        EncodeFloat(If(Floating, -Scale, Scale)).CopyTo(header, 12)
        Word(dataStart).CopyTo(header, 16)
        Word(Ratio).CopyTo(header, 18)
        EncodeFloat(Rate).CopyTo(header, 20)
        f.Write(header, 0, 512)
        ' The heading's block count is dataStart minus 2, so 3 in the example above.
        Dim ps As Byte() = ParameterSection(dataStart - 2)
        f.Write(ps, 0, ps.Length)
        ' Padding to 512 × (dataStart − 1) bytes makes the frames begin exactly at block
        ' dataStart.
        f.SetLength(512 * (dataStart - 1))
        f.Position = f.Length
        Dim put = Sub(v As Single, isWord As Boolean)
                      ' Integer files round only X, Y and Z by Scale; residuals and analog samples
                      ' are written as plain words.
                      Dim b As Byte() = If(Floating, EncodeFloat(v), Word(CInt(If(isWord, v, Math.Round(v / Scale)))))
                      f.Write(b, 0, b.Length)
                  End Sub
        For fr As Integer = 0 To Frames - 1
            For Each p In MyPoints
                For c As Integer = 0 To 3
                    put(p.XYZR(fr * 4 + c), c = 3)
                Next
            Next
            ' Sample s of channel a in frame fr is read at fr × Ratio + s, so each channel needs
            ' Frames × Ratio samples.
            For s As Integer = 0 To Ratio - 1
                For Each a In MyAnalog
                    put(a.Samples(fr * Ratio + s), True)
                Next
            Next
        Next
        ' The file length is rounded up to a whole number of 512-byte blocks.
        f.SetLength(((f.Length + 511) \ 512) * 512)
        File.WriteAllBytes(path, f.ToArray())
        Return path
    End Function

    ''' <summary>
    ''' The parameter section without padding: 4-byte heading, then the entries.
    ''' </summary>
    Public Function ParameterSection(blocks As Integer) As Byte()
        Dim m As New MemoryStream()
        ' The fourth heading byte names the processor format: 84 for PC, 85 for DEC, 86 for MIPS.
        m.Write({1, 80, CByte(blocks), If(Dec, CByte(85), If(Mips, CByte(86), CByte(84)))}, 0, 4)
        For id As Integer = 1 To MyGroups.Count
            Dim g As String = MyGroups(id - 1)
            Dim n As Byte() = Encoding.UTF8.GetBytes(g)
            ' A group stores its ID as 256 minus the ID; its parameters carry the positive ID.
            m.Write({If(MyLocked.Contains(g), CByte(256 - n.Length), CByte(n.Length)), CByte(256 - id)}, 0, 2)
            m.Write(n, 0, n.Length)
            Dim d As Byte() = Encoding.UTF8.GetBytes(If(GroupDescriptions.ContainsKey(g), GroupDescriptions(g), ""))
            ' The group offset counts this word, the description length byte and the description.
            m.Write(Word(3 + d.Length), 0, 2)
            m.WriteByte(CByte(d.Length))
            m.Write(d, 0, d.Length)
            For Each p In MyParams.Where(Function(x) x.Group = g)
                ' The record is changed where it is stored, so every call patches the current ID.
                p.Bytes(1) = CByte(id)
                m.Write(p.Bytes, 0, p.Bytes.Length)
            Next
        Next
        Return m.ToArray()
    End Function

    Public Shared Function TempPath(name As String) As String
        ' All tests share this folder, so reusing a name overwrites the earlier file.
        Dim d As String = Path.Combine(Path.GetTempPath(), "c3dtests")
        Directory.CreateDirectory(d)
        Return Path.Combine(d, name & ".c3d")
    End Function

    ''' <summary>
    ''' A walking trial: 10 frames at 100 Hz from frame 1, markers LASI (valid, residual word 2) and
    ''' RASI (occluded in frames 1, 4 and 5), the angle LKneeAngles, two analog channels at 2 samples
    ''' per frame, one subject, three contexts, three events stored out of time order, two ANALYSIS
    ''' parameters and one force plate.
    ''' </summary>
    Public Shared Function Sample(Optional floating As Boolean = True, Optional dec As Boolean = False, Optional mips As Boolean = False) As C3DWriter
        ' The format flags are set in the initializer, before the Word and EncodeFloat calls below
        ' run.
        Dim w As New C3DWriter With {.Floating = floating, .Dec = dec, .Mips = mips, .Ratio = 2}
        Dim lasi As New List(Of Single), rasi As New List(Of Single), knee As New List(Of Single)
        For f As Integer = 1 To 10
            lasi.AddRange({10 * f, 20 + f, 30, 2})
            ' A residual of -1 marks RASI occluded in frames 1, 4 and 5.
            rasi.AddRange({-10 * f, 5, 30, If(f = 1 OrElse f = 4 OrElse f = 5, -1, 3)})
            knee.AddRange({f, 0, -f, 0})
        Next
        w.Point("LASI", lasi.ToArray())
        w.Point("RASI", rasi.ToArray())
        w.Point("LKneeAngles", knee.ToArray())
        w.Analog("Fz", Enumerable.Range(0, 20).Select(Function(i) CSng(10 * i)).ToArray())
        w.Analog("Fx", Enumerable.Range(0, 20).Select(Function(i) CSng(-i)).ToArray())
        ' Each row pairs a list parameter (MARKERS, ANGLES) with the prefix of its units parameter
        ' (MARKER_UNITS, ANGLE_UNITS).
        w.StringParameter("POINT", "TYPE_GROUPS", {"MARKERS", "MARKER", "ANGLES", "ANGLE"}, 2)
        w.StringParameter("POINT", "DESCRIPTIONS", {"", "", ""})
        w.StringParameter("POINT", "MARKERS", {"LASI", "RASI"})
        w.StringParameter("POINT", "ANGLES", {"LKneeAngles"})
        w.StringParameter("POINT", "MARKER_UNITS", {"mm"})
        w.StringParameter("POINT", "ANGLE_UNITS", {"deg"})
        w.FloatParameter("ANALOG", "SCALE", {2}, 0.5F, 1)
        w.IntegerParameter("ANALOG", "OFFSET", 0, 0)
        w.FloatParameter("ANALOG", "GEN_SCALE", {}, 2)
        w.StringParameter("ANALOG", "UNITS", {"N", "N"})
        w.IntegerParameter("SUBJECTS", "USED", 1)
        w.StringParameter("SUBJECTS", "NAMES", {"Pat"})
        w.StringParameter("SUBJECTS", "MARKER_SETS", {"PlugInGait"})
        w.IntegerParameter("EVENT_CONTEXT", "USED", 3)
        w.StringParameter("EVENT_CONTEXT", "LABELS", {"Left", "Right", "General"})
        w.IntegerParameter("EVENT_CONTEXT", "ICON_IDS", 0, 1, 2)
        ' A 3 × 3 array of words, one red-green-blue triple per context.
        w.RawParameter("EVENT_CONTEXT", "COLOURS", 2, {3, 3}, New Short() {255, 0, 0, 0, 255, 0, 0, 0, 255}.SelectMany(Function(v) w.Word(v)).ToArray())
        w.IntegerParameter("EVENT", "USED", 3)
        w.StringParameter("EVENT", "CONTEXTS", {"Left", "Left", "Left"})
        w.StringParameter("EVENT", "LABELS", {"Foot Strike", "Foot Strike", "Foot Off"})
        w.StringParameter("EVENT", "SUBJECTS", {"Pat", "Pat", "Pat"})
        ' Two floats per event with dimensions {2, 3}; the second float holds the times 0.08, 0.02
        ' and 0.05, out of order.
        w.FloatParameter("EVENT", "TIMES", {2, 3}, 0, 0.08F, 0, 0.02F, 0, 0.05F)
        w.IntegerParameter("EVENT", "ICON_IDS", 1, 1, 2)
        w.IntegerParameter("EVENT", "GENERIC_FLAGS", 0, 0, 0)
        w.StringParameter("EVENT", "DESCRIPTIONS", {"", "", ""})
        w.IntegerParameter("ANALYSIS", "USED", 2)
        w.StringParameter("ANALYSIS", "NAMES", {"Step Length", "Cadence"})
        w.StringParameter("ANALYSIS", "CONTEXTS", {"Left", "General"})
        w.StringParameter("ANALYSIS", "SUBJECTS", {"Pat", "Pat"})
        w.StringParameter("ANALYSIS", "UNITS", {"m", "steps/min"})
        w.StringParameter("ANALYSIS", "DESCRIPTIONS", {"", ""})
        w.FloatParameter("ANALYSIS", "VALUES", {2}, 0.6F, 110)
        w.IntegerParameter("FORCE_PLATFORM", "USED", 1)
        w.IntegerParameter("FORCE_PLATFORM", "TYPE", 2)
        ' Four corners of X, Y and Z for one plate, matching dimensions {3, 4, 1}.
        w.FloatParameter("FORCE_PLATFORM", "CORNERS", {3, 4, 1}, 0, 0, 0, 500, 0, 0, 500, 400, 0, 0, 400, 0)
        w.FloatParameter("FORCE_PLATFORM", "ORIGIN", {3, 1}, 1, 2, -40)
        w.RawParameter("FORCE_PLATFORM", "CHANNEL", 2, {6, 1}, New Short() {1, 2, 3, 4, 5, 6}.SelectMany(Function(v) w.Word(v)).ToArray())
        w.IntegerParameter("TRIAL", "ACTUAL_START_FIELD", 1, 0)
        ' The end field 10 agrees with the header's last frame, 1 + 10 − 1.
        w.IntegerParameter("TRIAL", "ACTUAL_END_FIELD", 10, 0)
        w.StringParameter("MANUFACTURER", "SOFTWARE", {"C3DWriter"})
        Return w
    End Function
End Class
