Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Media


Namespace EclipseBrowser
''' <summary>
''' Registries shared by the whole browser. The loader only appends to the lists and never clears
''' them, so loading twice leaves duplicate entries.
''' </summary>
Module NodeAndFileTypes

#Region "Public Module Level Variables"
    Friend MetaDataFileType As EclipseFileType
    Friend ProcessedDataFileType As EclipseFileType

    Friend TopLevelNodeType As EclipseNodeType
    Friend UnknownNodeType As EclipseNodeType

    Friend TrialNodeType As EclipseNodeType

    Friend EclipseNodeTypes As New List(Of EclipseNodeType)
    Friend EclipseFileTypes As New List(Of EclipseFileType)
    Friend EclipseFileImages As New List(Of EclipseFileImage)
    Friend EclipseHostApplications As New List(Of EclipseHostApplication)


#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Parses "R G B" separated by single spaces; "255 128 0" gives
    ''' orange and any fourth part is ignored. Nothing, fewer than three parts, a doubled space or a
    ''' value over 255 all give white.
    ''' </summary>
    Friend Function ConvertSpaceSeparatedColourToColor(ByVal spaceSeparated As String) As Color
        Try
            If spaceSeparated Is Nothing Then
                Return Color.FromRgb(255, 255, 255)
            End If

            Dim splitStr As String() = spaceSeparated.Split(" ")
            Return Color.FromRgb(Convert.ToByte(splitStr(0)), Convert.ToByte(splitStr(1)), Convert.ToByte(splitStr(2)))
        Catch ex As Exception
            Return Color.FromRgb(255, 255, 255)
        End Try
    End Function

    ''' <summary>
    ''' Inverse of the parser above, e.g. "255 128 0". Alpha is dropped.
    ''' </summary>
    Friend Function ConvertColourToSpaceSeparatedString(ByVal c As Color) As String
        Return c.R.ToString & " " & c.G.ToString & " " & c.B.ToString
    End Function

#End Region

    Friend Sub LoadEclipseNodeAndFileTypes(ByVal xe As XElement)

        Try
            ' Tag description overrides are optional. A failure here is swallowed so the type
            ' definitions still load, and a Nothing preference keeps the existing Desc.
            Try

                Dim tags = From tag In xe...<Tag>

                For Each EncodedTag In tags
                    EncodedTag.@Desc = If(SharedPreferencesViewModel.TagMapping(EncodedTag.@Tag), EncodedTag.@Desc)
                Next
            Catch ex As Exception

            End Try

            For Each xe_hoststart In xe...<HostApplication>
                EclipseHostApplications.Add(New EclipseHostApplication(xe_hoststart))
            Next


            For Each xe_fileimage In xe...<FileImage>
                EclipseFileImages.Add(New EclipseFileImage(xe_fileimage))
            Next

            For Each xe_Node In xe...<NodeType>
                EclipseNodeTypes.Add(New EclipseNodeType(xe_Node))
            Next

            For Each xe_FilesTypes In xe...<FileType>
                EclipseFileTypes.Add(New EclipseFileType(xe_FilesTypes))
            Next

            ' Find returns Nothing when no type matches, so each of these special types can stay
            ' Nothing. The lookups need the lists above to be filled first.
            MetaDataFileType = EclipseFileTypes.Find(Function(item) item.HasExtension(xe.@MetaDataFileType))
            ProcessedDataFileType = EclipseFileTypes.Find(Function(item) item.HasExtension(xe.@ProcessedFileType))

            TopLevelNodeType = EclipseNodeTypes.Find(Function(item) item.Stereotype = xe.@ToplevelType)
            TrialNodeType = EclipseNodeTypes.Find(Function(item) item.Stereotype = xe.@TrialNodeType)
            UnknownNodeType = EclipseNodeTypes.Find(Function(item) item.Stereotype = xe.@UnknownType)

        Catch ex As Exception
            ' Entries added before the failure stay in the lists.
            MessageBox.Show("ERROR INITIALIZING ECLIPSE: FAILED TO READ NODE/FILE TYPE DEFINITIONS", "ERROR", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub







    ''' <summary>
    ''' Tries, in order: an exact match on the second-to-last name segment, the longest NodeType
    ''' prefix of it, a TYPE entry in the file's own [Node Information] section, and then a file
    ''' named like its folder. Names with only one period count as top level, and everything else is
    ''' unknown.
    ''' </summary>
    Friend Function GetTypeEncodedInFilename(ByVal filePath As String) As EclipseNodeType
        'Interesting... How often to we want to attach an eclipse Type to a node, when all that it is tagged
        'with is a number.  EG, everyone gets tagged with a trial... so you double click a text file,
        'if you dont check to see what type this is, they new blank node, sends you back to the menu, ugh!

        Dim result As EclipseNodeType = UnknownNodeType

        Dim Filename = Path.GetFileName(filePath) 'eg flip.flip.c3d
        Dim dirname = Path.GetDirectoryName(filePath)
        Dim segment = Filename.Split(".")

        'first try filenames
        If segment.Length >= 3 Then ' assume yes.. if its not it will get caught in sure does the the next catch
            ' "a.b.XY.c3d" gives "XY".
            Dim EncodedNodeType = segment(segment.Length - 2) 'assumes no more than one period in the name

            result = EclipseNodeTypes.Find(Function(item) item.NodeType = EncodedNodeType)

            If result Is Nothing Then 'Attempt to find stereotype by Substring
                Dim matchinglength As Integer = 0
                For Each nType In EclipseNodeTypes
                    ' The longest prefix wins whatever the list order. With types "AB" and "ABCD",
                    ' "ABCD7" resolves to "ABCD".
                    If EncodedNodeType.StartsWith(nType.NodeType) AndAlso nType.NodeType.Length > matchinglength Then 'So when you find a match record how far in the encoded type was 
                        result = nType                                                                                'you found your match.  then search for next match with higher matchlength
                        matchinglength = nType.NodeType.Length                                                       'and so on.. This prevents a EN, beating likely typename XY MPNX first
                    End If
                Next
            End If


            'so now: if the Isollated API, we have to check the CFG file for type
            If result Is Nothing Then 'some stereotypes are encoded in the CFG file
                'Then try the config file:  EG: Many Eclipse config files encode their node type if the config is written by a proper eclipse API
                Try
                    Dim CFGreader = File.OpenText(Path.Combine(dirname, Filename))
                    Dim inNodeInfo As Boolean = False
                    While Not CFGreader.EndOfStream
                        Dim Line = CFGreader.ReadLine()
                        'I Need to be reading the structure and interpreting as I go.
                        If Line.StartsWith("[Node Information]") Then
                            inNodeInfo = True
                        ElseIf Line.StartsWith("[") Then
                            inNodeInfo = False
                        ElseIf inNodeInfo AndAlso Line.StartsWith("TYPE") Then 'Typically the types are hiding in the [Node Information] part of the file
                            ' "TYPE = Trial " becomes "Trial". A line like "TYPES=..." leaves
                            ' "S=...", which does not start with "=", so it is ignored.
                            Line = Line.Substring(4) 'Chop off the word TYPE
                            Line = Line.TrimStart()
                            If Line.StartsWith("=") Then
                                Line = Line.Substring(1)
                                Line = Line.TrimStart()
                                Line = Line.TrimEnd()
                                result = EclipseNodeTypes.Find(Function(item) item.Stereotype = Line)
                            End If
                        End If
                    End While
                    CFGreader.Close()

                Catch ex As Exception
                    'DoNothing
                End Try

            End If

            If result Is Nothing Then
                Dim nameWithoutExtension = Path.GetFileNameWithoutExtension(filePath)
                Dim parentFolderName = Directory.GetParent(filePath).Name
                ' Only the last extension is removed, so "X.y.c3d" compares "X.y" with the folder
                ' name.
                If nameWithoutExtension = parentFolderName Then
                    result = TopLevelNodeType
                End If
            End If

        ElseIf segment.Length = 2 Then
            ' A name like "flip.c3d" is taken as top level without reading the file.
            result = TopLevelNodeType
        End If

        ' This can still be Nothing if no UnknownType stereotype was loaded.
        Return If(result, UnknownNodeType)
    End Function

End Module
End Namespace
