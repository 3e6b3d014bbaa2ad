' Wraps one EclipseNodeBaseClass so WPF can bind to it. Many members forward to the wrapped node
' and return a fixed fallback when no node is held: an empty string, zero, False, a new empty
' list, ST_Unknown, the unknown node type or the unknown image. Name changes go through SetName,
' which raises PropertyChanged so bound views refresh. Image uses a named image from ImageSources
' when the node names one that exists. Otherwise it asks the Windows shell for the file's small
' icon, converting each distinct icon index once and caching it in a map shared by every instance.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging 'Needed for BitmapSizeOptions
Imports System.Runtime.InteropServices

Namespace EclipseBrowser
Friend Class EclipseNodeViewModelBaseClass
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set only in the constructors. It may be Nothing, which is why most members check it before
    ''' forwarding.
    ''' </summary>
    Protected ReadOnly MyEclipseNode As EclipseNodeBaseClass
    Protected MyIsSelected As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Shared by all view models. Keys are shell icon indexes (SHFILEINFO.iIcon) and values are
    ''' ImageSource objects, so each distinct icon is converted to a bitmap once per process.
    ''' </summary>
    Protected Shared MyIconToImageSourceMap As New Hashtable

    ''' <summary>
    ''' Sequential layout keeps the fields in the order the native call writes them. The two strings
    ''' are fixed inline buffers of 260 and 80 characters, matching the native structure's size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SHFILEINFO
        Dim hIcon As IntPtr
        ' : icon 
        Dim iIcon As Int32
        ' : icoIndex
        Dim dwAttributes As Int32
        ' : SFGAO_ flags 
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
        Dim szDisplayName As String
        ' : display name (or path) 
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> _
        Dim szTypeName As String
        ' : type name 
    End Structure

    ''' <summary>
    ''' SHGetFileInfo fills psfi through ByRef. When SHGFI_ICON is requested, hIcon is a new icon
    ''' handle that the caller must release with DestroyIcon.
    ''' </summary>
    Private Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfo" (ByVal pszPath As String, ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Integer, ByVal uFlags As Integer) As IntPtr
    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    ''' <summary>
    ''' The flags are combined with Or. SHGFI_ICON Or SHGFI_SMALLICON gives &amp;H101, which asks
    ''' for a small icon handle. SHGFI_LARGEICON is zero, so leaving out the small flag selects the
    ''' large icon.
    ''' </summary>
    Const SHGFI_ICON As Integer = &H100
    Const SHGFI_SMALLICON As Integer = &H1
    Const SHGFI_LARGEICON As Integer = &H0

    ''' <summary>
    ''' Protected, so only derived view models create instances.
    ''' </summary>
    Protected Sub New(node As EclipseNodeBaseClass)
        MyEclipseNode = node
    End Sub

    ''' <summary>
    ''' Reads the node directly, with no Nothing check, unlike most members below.
    ''' </summary>
    Public ReadOnly Property HasCheckedForSubNodes As Boolean
        Get
            Return MyEclipseNode.HasCheckedForSubFolders
        End Get
    End Property

    Public Function HasSubNodes() As Boolean
        Return MyEclipseNode.HasSubFolder
    End Function

    ''' <summary>
    ''' Shares the other view model's node object, so both view models show and change the same
    ''' node. MyIsSelected is not copied and starts False.
    ''' </summary>
    Protected Sub New(ecvm As EclipseNodeViewModelBaseClass)
        MyEclipseNode = ecvm.MyEclipseNode
    End Sub

    Public ReadOnly Property Name As String
        Get
            If MyEclipseNode Is Nothing Then
                Return ""
            Else
                Return MyEclipseNode.Name
            End If
        End Get
    End Property

    ''' <summary>
    ''' After the node's name is written, "Name" is raised so bindings re-read the Name getter. With
    ''' no node, nothing is written and no event fires.
    ''' </summary>
    Friend Sub SetName(name As String)
        If MyEclipseNode IsNot Nothing Then
            MyEclipseNode.Name = name
            RaisePropertyChanged("Name")
        End If
    End Sub

    Friend ReadOnly Property IsFolder As Boolean
        Get
            If MyEclipseNode Is Nothing Then Return False
            Return MyEclipseNode.IsFolder
        End Get
    End Property

    Friend ReadOnly Property NodePath As String
        Get
            If MyEclipseNode Is Nothing Then
                Return ""
            Else
                Return MyEclipseNode.NodePath
            End If
        End Get
    End Property

    Friend ReadOnly Property NodeType As EclipseNodeType
        Get
            If MyEclipseNode Is Nothing Then
                Return NodeAndFileTypes.UnknownNodeType
            Else
                Return MyEclipseNode.NodeType
            End If
        End Get
    End Property

    Friend ReadOnly Property MetaDataFilePath As String
        Get
            If MyEclipseNode Is Nothing Then
                Return ""
            Else
                Return MyEclipseNode.MetaDataFilePath
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no node, each call returns a new empty list, so items added to it go nowhere. Otherwise
    ''' the node's own list is returned, and changes to it change the node.
    ''' </summary>
    Friend ReadOnly Property AssociatedNodes As List(Of EclipseNodeBaseClass)
        Get
            If MyEclipseNode Is Nothing Then
                Return New List(Of EclipseNodeBaseClass)
            Else
                Return MyEclipseNode.AssociatedNodes
            End If
        End Get
    End Property

    Friend ReadOnly Property AssociatedFiles As List(Of EclipseFileGroup)
        Get
            If MyEclipseNode Is Nothing Then
                Return New List(Of EclipseFileGroup)
            Else
                Return MyEclipseNode.AssociatedFiles
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no node the ID is 0. CreateChild also returns 0 in that case.
    ''' </summary>
    Friend ReadOnly Property EclipseNodeID As Integer
        Get
            If MyEclipseNode Is Nothing Then
                Return 0
            Else
                Return MyEclipseNode.ID
            End If
        End Get
    End Property

    Friend Sub Search(svm As CurrentSearchViewModel)
        If MyEclipseNode IsNot Nothing Then MyEclipseNode.Search(svm.CurrentSearch)
    End Sub

    ''' <summary>
    ''' Overridable so derived view models can search differently. Here it passes the path straight
    ''' to the node.
    ''' </summary>
    Friend Overridable Function FindEclipseNodeWithPath(fullPath As String) As EclipseNodeBaseClass
        Return MyEclipseNode.FindEclipseNodeWithPath(fullPath)
    End Function

    Friend Sub AddBackupReference(destinationPath As String)
        If MyEclipseNode IsNot Nothing Then MyEclipseNode.AddBackupReference(destinationPath)
    End Sub

    Friend Sub RemoveBackupReference(destinationPath As String)
        If MyEclipseNode IsNot Nothing Then MyEclipseNode.RemoveBackupReference(destinationPath)
    End Sub

    Friend Function CreateChild(nodeType As EclipseNodeType, Optional name As String = "") As Integer
        If MyEclipseNode IsNot Nothing Then
            Return MyEclipseNode.CreateChild(nodeType, name)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Parameterized property that asks the wrapped node to find a node by ID. It gives Nothing
    ''' when no node is held.
    ''' </summary>
    Friend ReadOnly Property EclipseNode(NodeID As Integer) As EclipseNodeBaseClass
        Get
            If MyEclipseNode Is Nothing Then
                Return Nothing
            Else
                Return MyEclipseNode.FindEclipseNode(NodeID)
            End If
        End Get
    End Property

    Friend ReadOnly Property Stereotype As String
        Get
            If MyEclipseNode Is Nothing Then
                Return ST_Unknown
            Else
                Return MyEclipseNode.Stereotype
            End If
        End Get
    End Property

    Friend Function IsMyEclipseNode(node As EclipseNodeBaseClass) As Boolean
        If MyEclipseNode Is Nothing Then
            Return False
        Else
            Return MyEclipseNode Is node
        End If
    End Function

    Public ReadOnly Property CheckedImage As ImageSource
        Get
            Return ImageSources.Item("CheckBoxes24")
        End Get
    End Property

    Public ReadOnly Property ArchivedImage As ImageSource
        Get
            Return ImageSources.Item("Erase24")
        End Get
    End Property

    ''' <summary>
    ''' TypeOf ... Is also matches classes derived from EclipseNodeSearchResultContainer.
    ''' </summary>
    Friend ReadOnly Property IsSearchContainer As Boolean
        Get
            If MyEclipseNode Is Nothing Then
                Return False
            Else
                Return TypeOf (MyEclipseNode) Is EclipseNodeSearchResultContainer
            End If
        End Get
    End Property

    Friend ReadOnly Property MetaDataValue(section As String, key As String) As String
        Get
            If MyEclipseNode Is Nothing Then
                Return ""
            Else
                Return MyEclipseNode.MetaDataValue(section, key)
            End If
        End Get
    End Property

    Friend Sub SaveMetadataFile(filename As String, nodeType As EclipseNodeType)
        If MyEclipseNode IsNot Nothing Then MyEclipseNode.SaveMetaDataFile(filename, nodeType)
    End Sub

    Friend Overridable Sub Delete()
        If MyEclipseNode IsNot Nothing Then MyEclipseNode.Delete()
    End Sub

    ''' <summary>
    ''' The order is: no node gives UnknownImage; an empty image name, or one missing from
    ''' ImageSources, gives the shell icon; otherwise the named image.
    ''' </summary>
    Public Overridable ReadOnly Property Image As ImageSource
        Get
            If MyEclipseNode Is Nothing Then
                Return UnknownImage
            ElseIf String.IsNullOrEmpty(MyEclipseNode.Image) OrElse Not ImageSources.ContainsKey(MyEclipseNode.Image) Then
                ' Get Image
                Dim shfi = New SHFILEINFO
                ' Asks the shell for the small icon of NodePath. The return value is ignored, and
                ' only iIcon and hIcon are read afterward.
                SHGetFileInfo(MyEclipseNode.NodePath, 0, shfi, Marshal.SizeOf(shfi), SHGFI_ICON Or SHGFI_SMALLICON)

                ' Files that share a shell icon index get the same cached ImageSource. The image is
                ' a copy, so the shell's icon handle is destroyed either way.
                If MyIconToImageSourceMap.ContainsKey(shfi.iIcon) Then
                    DestroyIcon(shfi.hIcon)
                    Return CType(MyIconToImageSourceMap(shfi.iIcon), ImageSource)
                Else
                    ' Int32Rect.Empty converts the whole icon. For example, if one file yields
                    ' index 5, that bitmap is stored. A later file that also yields index 5 takes
                    ' the cached branch above and gets the same object.
                    MyIconToImageSourceMap.Add(shfi.iIcon, System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(
                                          shfi.hIcon,
                                          Int32Rect.Empty,
                                          BitmapSizeOptions.FromEmptyOptions()))
                    DestroyIcon(shfi.hIcon)

                    Return CType(MyIconToImageSourceMap(shfi.iIcon), ImageSource)
                End If

            Else
                Return ImageSources.Item(MyEclipseNode.Image)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raised by SetName. IsSelected's setter does not call it.
    ''' </summary>
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Each read creates a new command object, and derived classes may supply their own.
    ''' </summary>
    Public Overridable ReadOnly Property SelectThisNode As ICommand
        Get
            Return New SelectThisNodeCommand
        End Get
    End Property

    Public Overridable ReadOnly Property OpenThisNode As ICommand
        Get
            Return New OpenThisNodeCommand
        End Get
    End Property

    ''' <summary>
    ''' The setter only stores the value and raises no PropertyChanged. Derived classes can override
    ''' it to add notification.
    ''' </summary>
    Public Overridable Property IsSelected As Boolean
        Get
            Return MyIsSelected
        End Get
        Set(value As Boolean)
            MyIsSelected = value
        End Set
    End Property

End Class
End Namespace
