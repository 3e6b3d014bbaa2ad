Imports C3DLibrary

''' <summary>
''' Opens the C3D file named on the command line and prints what a caller reads from it: the
''' summary (frames, rate, counts, labels, events) and the XML export.
''' </summary>
Public Module Program
    ''' <summary>
    ''' Exit codes: 2 for wrong usage, 1 for a file that is not valid C3D, and 0 after everything is
    ''' printed.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        ' Exactly one argument is accepted, so a path that contains spaces must be quoted on the
        ' command line.
        If args.Length <> 1 Then
            Console.WriteLine("usage: C3DExample file.c3d")
            Return 2
        End If
        Dim c3d As New C3DFile(args(0))
        If Not c3d.IsValid Then
            ' If(a, b) returns the fallback only when ErrorMessage is Nothing, so an empty message
            ' is printed as an empty line.
            Console.WriteLine(If(c3d.ErrorMessage, "Not a C3D file: " & args(0)))
            Return 1
        End If
        Console.WriteLine("File: " & c3d.FileName)
        Console.WriteLine("Frames: " & c3d.StartFrame & " to " & c3d.EndFrame & " at " & c3d.VideoRate & " Hz, analog ratio " & c3d.AnalogToVideoRatio)
        Console.WriteLine("Subjects: " & c3d.SubjectNames)
        ' Names are collected by index from 0 to TrajectoryCount - 1, so a count of 0 prints an
        ' empty list after the colon.
        Console.WriteLine("Trajectories (" & c3d.TrajectoryCount & "): " & String.Join(", ", Enumerable.Range(0, c3d.TrajectoryCount).Select(Function(i) c3d.GetTrajectory(i).Name)))
        Console.WriteLine("Analog channels (" & c3d.AnalogChannelCount & "): " & String.Join(", ", Enumerable.Range(0, c3d.AnalogChannelCount).Select(Function(i) c3d.GetAnalogChannel(i).Name)))
        Console.WriteLine("Contexts: " & c3d.ContextCount & ", force plates: " & c3d.ForceplateCount & ", parameters: " & c3d.ParameterCount)
        Console.WriteLine("Events (" & c3d.EventCount & "):")
        For i As Integer = 0 To c3d.EventCount - 1
            Dim e As C3DEvent = c3d.GetEvent(i)
            Console.WriteLine("  " & e.Time.ToString("0.000") & " s  " & e.Context.Name & " " & e.Label)
        Next
        ' The whole XML export is written as one string after the summary.
        Console.WriteLine(c3d.SaveAsXML().ToString())
        Return 0
    End Function
End Module
