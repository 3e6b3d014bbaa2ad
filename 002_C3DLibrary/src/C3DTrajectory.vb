' Exposes one marker trajectory of a C3D file as four parallel Single arrays, residual, X, Y and
' Z, indexed by frame offset from the file's StartFrame. Data is read lazily: most accessors call
' ReadData first, and it decodes raw bytes starting at DataStartIndex, which must be set
' beforehand, as floats or as scaled 16-bit integers. A negative residual marks a frame invalid,
' and queries then return an occluded point, Unknown or NaN for that frame. Name and subject
' prefix come from the POINT group's LABELS parameter, split at ':' when the file uses prefixes.
' Time queries map seconds to indexes through VideoRate and StartFrame.
Imports System.IO
Imports System.Xml.Linq

<System.Diagnostics.DebuggerDisplay("Name = {MyName}")>
Public Class C3DTrajectory
    Inherits C3DBase
    ''' <summary>
    ''' The order R, X, Y, Z matches EC3DTrajectoryComponent, so MyRXYZ(component) selects the
    ''' matching array directly.
    ''' </summary>
    Private MyRXYZ As New List(Of Single())
    Private MySubjectPrefix As String = ""
    Private MyPrefixedName As String = ""
    ''' <summary>
    ''' -1 means unset, and ReadData returns False until it is assigned.
    ''' </summary>
    Private MyDataStartIndex As Integer = -1

    ''' <summary>
    ''' Starts with four empty arrays, which ReadData sizes to the file's frame count.
    ''' </summary>
    Public Sub New(index() As Integer, ByRef file As C3DFile)
        MyBase.New(file, index, True)
        For i As Integer = 0 To 3
            MyRXYZ.Add(New Single() {})
        Next
    End Sub

    ''' <summary>
    ''' Stores the caller's arrays in the order R, X, Y, Z. It also writes the label and an empty
    ''' description at the given index, and adds the name to the type group for the unit if one
    ''' exists.
    ''' </summary>
    Public Sub New(name As String, unit As String, index() As Integer, ByRef file As C3DFile, ByRef X() As Single, ByRef Y() As Single, ByRef Z() As Single, ByRef R() As Single)
        MyBase.New(file, index, False)
        MyName = name
        MyRXYZ.Add(R)
        MyRXYZ.Add(X)
        MyRXYZ.Add(Y)
        MyRXYZ.Add(Z)
        MyFile.SetParameterValue(GroupName(), NameParamName(), name, index)
        MyFile.SetParameterValue(GroupName(), "DESCRIPTIONS", "", index)
        Dim TG As C3DTypeGroup = MyFile.GetTypeGroupFromUnit(unit)
        If TG IsNot Nothing Then TG.AddLabel(name)
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            ' Frames are inclusive: StartFrame 1 and EndFrame 100 give 100.
            Return MyFile.EndFrame - MyFile.StartFrame + 1
        End Get
    End Property

    Friend WriteOnly Property DataStartIndex As Integer
        Set(value As Integer)
            MyDataStartIndex = value
        End Set
    End Property

    Friend Function ReadData() As Boolean
        If Not MyDataStillNeedsToBeRead Then Return True
        If MyDataStartIndex < 0 Then Return False
        Dim index As Integer = MyDataStartIndex
        ' ReDim Preserve keeps any existing values; frames that are never decoded stay 0, which
        ' counts as valid.
        Dim len As Integer = MyFile.EndFrame - MyFile.StartFrame + 1
        For c As Integer = 0 To 3
            ReDim Preserve MyRXYZ(c)(len - 1)
        Next
        ' Only the magnitude of VideoScale is used as the integer multiplier.
        Dim factor As Single = If(MyFile.VideoScale < 0, -MyFile.VideoScale, MyFile.VideoScale)
        Dim dataCnt As Integer = MyFile.MyC3DData.Length
        Dim isFP As Boolean = MyFile.UsesFloatingPoint
        ' Float frames hold X, Y, Z and the residual at offsets 0, 4, 8 and 12; integer frames
        ' hold them at offsets 0, 2, 4 and 6.
        For frame As Integer = 0 To MyFile.EndFrame - MyFile.StartFrame
            For c As Integer = 0 To 2
                If isFP Then
                    MyRXYZ(c + 1)(frame) = MyFile.ToSingle(MyFile.MyC3DData, index + c * 4)
                Else
                    MyRXYZ(c + 1)(frame) = MyFile.ToInt16(MyFile.MyC3DData, index + c * 2) * factor
                End If
            Next
            If isFP Then
                MyRXYZ(0)(frame) = MyFile.ToSingle(MyFile.MyC3DData, index + 12)
                ' Float residuals of 32768 or more wrap to negative, for example 65535 becomes -1,
                ' so they mark an invalid frame like the integer form.
                If MyRXYZ(0)(frame) >= 32768.0F Then MyRXYZ(0)(frame) -= 65536.0F
            Else
                MyRXYZ(0)(frame) = MyFile.ToInt16(MyFile.MyC3DData, index + 6)
            End If
            ' A positive residual keeps only its low byte, scaled: the word 515 (0x0203) becomes
            ' 3, times a factor of 0.1 gives 0.3. Zero stays 0 and still counts as valid.
            If MyRXYZ(0)(frame) > 0 Then MyRXYZ(0)(frame) = (CShort(MyRXYZ(0)(frame)) And &HFFS) * factor
            index += MyFile.BytesPerFrame
            ' Stops when the next frame would start past the data, and the remaining frames keep
            ' their zero values.
            If index >= dataCnt Then Exit For
        Next
        MyDataStillNeedsToBeRead = False
        Return True
    End Function

    ''' <summary>
    ''' Writes one frame as four 4-byte floats, X, Y, Z and then the residual; videoFrame must lie
    ''' between StartFrame and EndFrame or the array index fails.
    ''' </summary>
    Friend Sub WriteData(ByRef file As Stream, videoFrame As Integer)
        ReadData()
        file.Write(BitConverter.GetBytes(MyRXYZ(1)(videoFrame - MyFile.StartFrame)), 0, 4)
        file.Write(BitConverter.GetBytes(MyRXYZ(2)(videoFrame - MyFile.StartFrame)), 0, 4)
        file.Write(BitConverter.GetBytes(MyRXYZ(3)(videoFrame - MyFile.StartFrame)), 0, 4)
        ' A positive residual is written unscaled again, as ReadData expects to find it.
        Dim r As Single = MyRXYZ(0)(videoFrame - MyFile.StartFrame)
        file.Write(BitConverter.GetBytes(If(r > 0, r / Math.Abs(MyFile.VideoScale), r)), 0, 4)
    End Sub

    ''' <summary>
    ''' XYZ gives a point that is occluded when the residual is negative. Any other component gives
    ''' a C3DSingle, or Unknown when the residual is negative.
    ''' </summary>
    Private Function CreateTrajectoryComponent(component As EC3DTrajectoryComponent, index As Integer) As C3DType
        If component = EC3DTrajectoryComponent.XYZ Then
            Return New C3DPoint(MyRXYZ(0)(index) < 0,
                                MyRXYZ(1)(index), MyRXYZ(2)(index), MyRXYZ(3)(index))
        Else
            If MyRXYZ(0)(index) >= 0 Then
                Return New C3DSingle(MyRXYZ(component)(index))
            Else
                Return C3DType.Unknown
            End If
        End If
    End Function

    Private Sub GetNameAndPrefix()
        ' Falls back to "?" when the label parameter is missing.
        MyPrefixedName = MyFile.GetParameterValue(GroupName(), NameParamName(), MyIndex, "?").ToString
        If MyFile.UsesPrefixes Then
            ' Only an exact two-part split sets a prefix, so "A:B:C" keeps the whole label as the
            ' name with no prefix.
            Dim sp() As String = MyPrefixedName.Split(":")
            If sp.Length = 2 Then
                MySubjectPrefix = sp(0)
                MyName = sp(1)
            Else
                MySubjectPrefix = ""
                MyName = MyPrefixedName
            End If
        Else
            MyName = MyPrefixedName
            MySubjectPrefix = ""
        End If
    End Sub

    Public Overrides Property Name As String
        Get
            ' An empty name triggers a fresh parameter lookup on every read.
            If MyName = "" Then GetNameAndPrefix()
            Return MyName
        End Get
        Set(value As String)
            ' Restores the known prefix unless the value already contains a colon: prefix Sub1 and
            ' value LHEE give Sub1:LHEE.
            If MyFile.UsesPrefixes AndAlso value.Split(":").Length < 2 AndAlso Not String.IsNullOrEmpty(MySubjectPrefix) Then
                value = MySubjectPrefix & ":" & value
            End If
            MyBase.Name = value
        End Set
    End Property

    Public ReadOnly Property Prefix As String
        Get
            If MyFile.UsesPrefixes AndAlso MySubjectPrefix = "" Then GetNameAndPrefix()
            Return MySubjectPrefix
        End Get
    End Property

    Protected Overrides Function CreateXML() As XElement
        If ReadData() Then
            ' Writes Unit and Subject attributes, then child elements R, X, Y and Z, each holding
            ' the whole array as text; returns Nothing if the data cannot be read.
            Dim root As New XElement(<Trajectory Unit=<%= Unit %> Subject=<%= Subject.Name %>/>)
            Dim XYZRsStr() As String = {"R", "X", "Y", "Z"}
            For c As Integer = 0 To 3
                Dim e As New XElement(XYZRsStr(c))
                e.Value = C3DConstants.SingleArrayToString(MyRXYZ(c))
                root.Add(e)
            Next
            Return root
        End If
        Return Nothing
    End Function

    Public ReadOnly Property Subject As C3DSubject
        Get
            If MyFile.UsesPrefixes Then
                ' Looks up the subject by prefix when prefixes are used, and otherwise takes the
                ' first subject.
                Return MyFile.GetSubject(Prefix)
            Else
                Return MyFile.GetSubject(0)
            End If
        End Get
    End Property

    Friend Overrides Function Clone(index() As Integer) As C3DBase
        ' Creates an unread trajectory at the new index on the same file, so no frame data is
        ' carried over.
        Return New C3DTrajectory(index, MyFile)
    End Function

    Friend Overrides Function GroupName() As String
        Return "POINT"
    End Function

    Protected Overrides Function NameParamName() As String
        Return "LABELS"
    End Function

    Public ReadOnly Property Unit As String
        Get
            If MyPrefixedName = "" Then GetNameAndPrefix()
            ' Looks up the unit by the full prefixed label; without a matching type group it falls
            ' back to POINT:UNITS, or "mm" if that parameter is absent.
            Dim TG As C3DTypeGroup = MyFile.GetTypeGroup(MyPrefixedName)
            If TG IsNot Nothing Then
                Return TG.Unit
            Else
                Return MyFile.GetParameterValue("POINT", "UNITS", 0, "mm").ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property FirstValidFrame As Integer
        Get
            If ReadData() Then
                For i As Integer = 0 To MyRXYZ(0).Length - 1
                    ' Converts the array offset back to a file frame number; -1 means no valid
                    ' frame, or the data could not be read.
                    If MyRXYZ(0)(i) >= 0 Then Return MyFile.StartFrame + i
                Next
            End If
            Return -1
        End Get
    End Property

    Public Overrides ReadOnly Property LastValidFrame As Integer
        Get
            If ReadData() Then
                For i As Integer = MyRXYZ(0).Length - 1 To 0 Step -1
                    If MyRXYZ(0)(i) >= 0 Then Return MyFile.StartFrame + i
                Next
            End If
            Return -1
        End Get
    End Property

    Public Sub ExpandBoundingBox(ByRef bb As C3DBoundingBox)
        ' Only trajectories in mm contribute, and names starting with '*' are skipped.
        If Not ReadData() OrElse Not Unit = "mm" OrElse MyName.StartsWith("*") Then Exit Sub
        ' One point is reused for every frame; this works because Expand copies the first point
        ' and only reads values from later ones.
        Dim pt As New C3DPoint(False, 0, 0, 0)
        For i As Integer = 0 To MyRXYZ(0).Length - 1
            If MyRXYZ(0)(i) >= 0 Then
                pt.SetX(MyRXYZ(1)(i))
                pt.SetY(MyRXYZ(2)(i))
                pt.SetZ(MyRXYZ(3)(i))
                bb.Expand(pt)
            End If
        Next
    End Sub

    Public Function GetPointAt(frameNumber As Integer) As C3DType
        If Not ReadData() OrElse frameNumber < MyFile.StartFrame OrElse frameNumber > MyFile.EndFrame Then
            Return C3DType.Unknown
        End If
        frameNumber -= MyFile.StartFrame
        ' An invalid frame gives an occluded point here, not Unknown.
        Return New C3DPoint(MyRXYZ(0)(frameNumber) < 0, MyRXYZ(1)(frameNumber), MyRXYZ(2)(frameNumber), MyRXYZ(3)(frameNumber))
    End Function

    Public Function GetValueAt(time As Single, component As EC3DTrajectoryComponent) As C3DType
        If Not ReadData() Then Return C3DType.Unknown
        ' Index is 1 + time * rate - StartFrame, in hundredths. With rate 100, StartFrame 1 and
        ' time 0.255: hundredths 2550, idx 25, rem 50, which is halfway between indexes 25 and 26.
        Dim hundredths As Integer = CInt((1 + time * MyFile.VideoRate - MyFile.StartFrame) * 100)
        Dim idx As Integer = hundredths \ 100
        Dim [rem] As Integer = hundredths Mod 100
        ' A negative time offset, or an index past the end, gives Unknown; so does a fraction
        ' beyond the last frame, because no next frame exists to blend with.
        If hundredths >= 0 AndAlso idx < MyRXYZ(0).Length Then
            If [rem] = 0 Then Return CreateTrajectoryComponent(component, idx)
            If idx < MyRXYZ(0).Length - 1 Then
                ' Linear blend with weights (100 - rem) / 100 and rem / 100. For XYZ the result is
                ' occluded if either frame is; other components are Unknown if either frame is invalid.
                If CreateTrajectoryComponent(component, idx + 1) Is C3DType.Unknown Then Return C3DType.Unknown
                Return CreateTrajectoryComponent(component, idx) * (100 - [rem]) * 0.01 + CreateTrajectoryComponent(component, idx + 1) * [rem] * 0.01
            End If
        End If
        Return C3DType.Unknown
    End Function

    Public Function GetValuesBetween(time1 As Single, time2 As Single, component As EC3DTrajectoryComponent) As C3DType()
        If Not ReadData() Then Return C3DType.UnknownArray
        ' Ceiling on the start and floor on the end keep only whole frames inside the interval: at
        ' rate 100 with StartFrame 1, times 0.255 to 0.5 give indexes 26 through 50.
        Dim i1 As Integer = CInt(Math.Ceiling(1 + time1 * MyFile.VideoRate - MyFile.StartFrame))
        Dim i2 As Integer = CInt(Math.Floor(1 + time2 * MyFile.VideoRate - MyFile.StartFrame))
        If i1 >= 0 AndAlso i1 < MyRXYZ(0).Length Then
            ' The end is clamped to the last frame, while a start outside the data returns
            ' UnknownArray.
            If i2 >= MyRXYZ(0).Length Then i2 = MyRXYZ(0).Length - 1
            Dim ret(i2 - i1) As C3DType
            For i As Integer = i1 To i2
                ret(i - i1) = CreateTrajectoryComponent(component, i)
            Next
            Return ret
        End If
        Return C3DType.UnknownArray
    End Function

    Public Function GetValuesBetweenAsSingle(time1 As Single, time2 As Single, component As EC3DTrajectoryComponent) As Single()
        If Not ReadData() Then Return New Single() {}
        Dim i1 As Integer = CInt(Math.Ceiling(1 + time1 * MyFile.VideoRate - MyFile.StartFrame))
        Dim i2 As Integer = CInt(Math.Floor(1 + time2 * MyFile.VideoRate - MyFile.StartFrame))
        If i1 >= 0 AndAlso i1 < MyRXYZ(0).Length Then
            If i2 >= MyRXYZ(0).Length Then i2 = MyRXYZ(0).Length - 1
            Dim ret(i2 - i1) As Single
            For i As Integer = i1 To i2
                If MyRXYZ(0)(i) >= 0 Then
                    ret(i - i1) = MyRXYZ(component)(i)
                Else
                    ' Invalid frames come back as NaN, so the result array always covers every
                    ' frame in the range.
                    ret(i - i1) = Single.NaN
                End If
            Next
            Return ret
        End If
        Return New Single() {}
    End Function

    Public Function GetAllValues(component As EC3DTrajectoryComponent) As C3DType()
        If Not ReadData() Then Return C3DType.UnknownArray
        Dim ret(MyRXYZ(0).Length - 1) As C3DType
        For i As Integer = 0 To MyRXYZ(0).Length - 1
            ret(i) = CreateTrajectoryComponent(component, i)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Samples are evenly spaced and include both ends: times 0 to 1 with 5 samples give 0, 0.25,
    ''' 0.5, 0.75, 1. A single sample is taken at time1.
    ''' </summary>
    Public Function GetTimeNormalizedValuesBetween(time1 As Single, time2 As Single, sampleCnt As Integer, component As EC3DTrajectoryComponent) As C3DType()
        ' A sampleCnt of 0 gives an empty array.
        Dim ret(sampleCnt - 1) As C3DType
        For i As Integer = 0 To sampleCnt - 1
            ' The / operator divides in floating point, and each sample goes through GetValueAt,
            ' so it is interpolated between frames.
            ret(i) = GetValueAt(time1 + (time2 - time1) * If(sampleCnt > 1, i / (sampleCnt - 1), 0), component)
        Next
        Return ret
    End Function

End Class
