Imports System.Collections.Generic
Imports System.Xml.Linq

Namespace EclipseBrowser
Friend Class EclipseFileImage
    Public Name As String               'Name of the removable file type, this must be unique enough to use as a part of a tag value
    Public ImageName As String          'Name of an image to display as an overlay image for this type
    Public MultiImageName As String     'Name of an already loaded BitmapImage in the ImageSources dictionary.

    Public Sub New(xe As XElement)
        Name = GetString(xe.@Name, "")
        ImageName = GetString(xe.@Image, "")
        ' ImageName is read first because it is passed as the fallback value for MultiImage.
        MultiImageName = GetString(xe.@MultiImage, ImageName)
    End Sub
End Class
End Namespace
