Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' One channel of the ANALOG group, named by its LABELS parameter. The samples are kept as stored
''' in the file; the XML export gives them in units: (sample - OFFSET) * SCALE * GEN_SCALE.
''' </summary>
<System.Diagnostics.DebuggerDisplay("Name = {MyName}")>
Public Class C3DAnalogChannel
    Inherits C3DBase
    ''' <summary>
    ''' AnalogToVideoRatio samples per frame, frame after frame.
    ''' </summary>
    Private MySamples() As Single = New Single() {}
    ''' <summary>
    ''' -1 means no data offset has been set, and ReadData returns False until one is.
    ''' </summary>
    Private MyDataStartIndex As Integer = -1

    Public Sub New(ByVal index As Integer(), ByRef file As C3DFile)
        MyBase.New(file, index, True)
    End Sub

    Friend Overrides Function Clone(index As Integer()) As C3DBase
        Return New C3DAnalogChannel(index, MyFile)
    End Function

    Friend Overrides Function GroupName() As String
        Return "ANALOG"
    End Function

    Protected Overrides Function NameParamName() As String
        Return "LABELS"
    End Function

    Friend WriteOnly Property DataStartIndex As Integer
        Set(value As Integer)
            MyDataStartIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Sub-frame s of a frame sits s * channels values after the channel's first value. Integer
    ''' samples are signed unless ANALOG:FORMAT is UNSIGNED.
    ''' </summary>
    Friend Function ReadData() As Boolean
        If Not MyDataStillNeedsToBeRead Then Return True
        If MyDataStartIndex < 0 Then Return False
        Dim ratio As Integer = MyFile.AnalogToVideoRatio
        Dim isFP As Boolean = MyFile.UsesFloatingPoint
        Dim nBytesPerUnit As Integer = If(isFP, 4, 2)
        ReDim MySamples((MyFile.EndFrame - MyFile.StartFrame + 1) * ratio - 1)
        For frame As Integer = 0 To MyFile.EndFrame - MyFile.StartFrame
            For s As Integer = 0 To ratio - 1
                Dim index As Integer = MyDataStartIndex + frame * MyFile.BytesPerFrame + s * MyFile.AnalogChannelCount * nBytesPerUnit
                ' Frames past the end of the buffer keep their zero values.
                If index + nBytesPerUnit > MyFile.MyC3DData.Length Then Exit For
                If isFP Then
                    MySamples(frame * ratio + s) = MyFile.ToSingle(MyFile.MyC3DData, index)
                ElseIf MyFile.AnalogFormat = EC3DAnalogFormats.Unsigned Then
                    MySamples(frame * ratio + s) = MyFile.ToUInt16(MyFile.MyC3DData, index)
                Else
                    MySamples(frame * ratio + s) = MyFile.ToInt16(MyFile.MyC3DData, index)
                End If
            Next
        Next
        MyDataStillNeedsToBeRead = False
        Return True
    End Function

    ''' <summary>
    ''' Writes one sample as a 4-byte float. videoFrame is an absolute frame number and subFrame
    ''' counts from 0 to AnalogToVideoRatio - 1.
    ''' </summary>
    Friend Sub WriteData(ByRef file As Stream, videoFrame As Integer, subFrame As Integer)
        ReadData()
        file.Write(BitConverter.GetBytes(MySamples((videoFrame - MyFile.StartFrame) * MyFile.AnalogToVideoRatio + subFrame)), 0, 4)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the data cannot be read.
    ''' </summary>
    Protected Overrides Function CreateXML() As XElement
        If Not ReadData() Then Return Nothing
        Dim scale As Single = CSng(MyFile.GetParameterValue(GroupName, "SCALE", MyIndex, 1.0F)) * MyFile.GeneralAnalogScale
        Dim offset As Single = CSng(MyFile.GetParameterValue(GroupName, "OFFSET", MyIndex, 0.0F))
        Dim values(MySamples.Length - 1) As Single
        For i As Integer = 0 To MySamples.Length - 1
            values(i) = (MySamples(i) - offset) * scale
        Next
        Return New XElement(<AnalogChannel Unit=<%= MyFile.GetParameterValue(GroupName, "UNITS", MyIndex, "").ToString() %>><%= C3DConstants.SingleArrayToString(values) %></AnalogChannel>)
    End Function
End Class
