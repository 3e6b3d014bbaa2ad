Imports System.Windows.Media


Namespace EclipseBrowser
''' <summary>
''' One entry per FileImage element.
''' </summary>
Class EclipseFileImage
    Public Name As String               'Name of the removable file type, this must be unique enough to use as a part of a tag value
    Public ImageName As String          'Name of an image to display as an overlay image for this type
    Public MultiImageName As String     'Name of an already loaded BitmapImage in the ImageSources dictionary.

    Public Property FileImageCode As String

    Private _FileImageName As String
    Public Property FileImageName() As String
        Get
            Return _FileImageName
        End Get
        Set(ByVal Value As String)
            _FileImageName = Value
        End Set
    End Property

    Private _FileType As EclipseFileType
    Public Property FileType() As EclipseFileType
        Get
            Return _FileType
        End Get
        Set(ByVal Value As EclipseFileType)
            _FileType = Value
        End Set
    End Property

    Private _FileColor As Color
    Public Property FileColor() As Color
        Get
            Return _FileColor
        End Get
        Set(ByVal Value As Color)
            _FileColor = Value
        End Set
    End Property


    Private MyXE As XElement

    Public Sub New(ByVal xe As XElement)
        Me.MyXE = xe
        Name = GetString(xe.@Name, "")
        ImageName = GetString(xe.@Image, "")
        ' ImageName is read first because it is passed as the fallback value for MultiImage.
        MultiImageName = GetString(xe.@MultiImage, ImageName)

        With xe
            Me.FileImageCode = .@FileImageCode
            Me.FileImageName = .@FileImageName
            ' A missing or malformed colour gives white.
            Me.FileColor = ConvertSpaceSeparatedColourToColor(.@FileColor)

            ' The query runs against the file types already loaded when this image is built.
            Dim parents = From ft In EclipseFileTypes
                          Where ft.FileType.Equals(.@FileTypeCode)

            ' FileType is set only when exactly one file type has this code. With zero or several
            ' matches it stays Nothing.
            If parents.Count = 1 Then
                Me.FileType = parents(0)
            End If

        End With
    End Sub


End Class
End Namespace
