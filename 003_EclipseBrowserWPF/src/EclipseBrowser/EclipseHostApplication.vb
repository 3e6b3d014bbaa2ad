' Launches one host application described by an XML element, keeping its Name and the element
' itself. OpenHostApp builds a folder under Program Files and ValnebexFolder from the element's
' attributes, optionally picks the highest-versioned folder, starts the executable, and reports
' failures in a message box.
Imports System.Windows

Namespace EclipseBrowser
Class EclipseHostApplication

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Private MyXE As XElement

    Public Sub New(ByVal xe As XElement)
        Name = xe.@Name
        Me.MyXE = xe
    End Sub


    ''' <summary>
    ''' Runs Executable from Program Files\Valnebex\Folder, or from the highest-numbered version
    ''' folder of that name.
    ''' </summary>
    Public Sub OpenHostApp()


        Dim Directory = My.Computer.FileSystem.SpecialDirectories.ProgramFiles
        Directory = System.IO.Path.Combine(Directory, ValnebexFolder)


        Try
            If MyXE.@VersionNumberInFolder Then
                Dim subdirectories = System.IO.Directory.GetDirectories(Directory, MyXE.@Folder & "*")
                Dim biggestversion As Double = 0
                Dim path As String = System.IO.Path.Combine(Directory, MyXE.@Folder)
                For Each subd In subdirectories
                    Dim version As Double

                    ' The text after the folder prefix is read as a version number. With Folder
                    ' "App", "App2.5" gives 2.5 and beats "App2". A suffix that does not parse, or
                    ' is not above 0, is skipped, and the unversioned path stays.
                    If Double.TryParse(subd.Substring(System.IO.Path.Combine(Directory, MyXE.@Folder).Length), version) _
                    AndAlso version > biggestversion Then
                        biggestversion = version
                        path = subd
                    End If
                Next
                Directory = path
            Else
                Directory = System.IO.Path.Combine(Directory, MyXE.@Folder)
            End If


            Process.Start(System.IO.Path.Combine(Directory, MyXE.@Executable))

        Catch ex1 As System.SystemException
            ' Directory and process-start errors derive from SystemException, so the message
            ' includes the attempted executable path.
            MessageBox.Show(ex1.Message & vbCrLf & System.IO.Path.Combine(Directory, MyXE.@Executable), MyXE.@Name & " Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex2 As Exception
            MessageBox.Show("Unable to detect path to " & MyXE.@Name, MyXE.@Name & "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

End Class
End Namespace
