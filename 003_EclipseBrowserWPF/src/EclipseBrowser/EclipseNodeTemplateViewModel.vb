' Presents one EclipseNodeType as a bindable template entry. It exposes the type's name, its image
' looked up by ImageName in ImageSources, a tooltip built from the name, and a CreateNodeCommand
' for that type.
Imports System.Windows.Media
Imports System.Windows.Input

Namespace EclipseBrowser
Friend Class EclipseNodeTemplateViewModel
    Private MyEclipseNodeType As EclipseNodeType
    Private MyCommand As CreateNodeCommand

    Public Sub New(nodeType As EclipseNodeType)
        MyEclipseNodeType = nodeType
        ' The command is built once here, so every read of CreateNewCommand returns this same
        ' instance.
        MyCommand = New CreateNodeCommand(MyEclipseNodeType)
    End Sub

    Public ReadOnly Property NodeType() As String
        Get
            Return MyEclipseNodeType.NodeType
        End Get
    End Property

    Public ReadOnly Property Image() As ImageSource
        Get
            Return ImageSources.Item(MyEclipseNodeType.ImageName)
        End Get
    End Property

    Public ReadOnly Property CreateNewCommand As ICommand
        Get
            Return MyCommand
        End Get
    End Property

    Public ReadOnly Property Tooltip As String
        Get
            Return "Create new " & MyEclipseNodeType.NodeType
        End Get
    End Property
End Class
End Namespace
