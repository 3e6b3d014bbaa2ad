Option Strict On
Option Explicit On


Namespace My
<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region

    Public Shared ReadOnly Property [Default]() As MySettings
        Get

#If _MyType = "WindowsForms" Then
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property Compress() As Boolean
        Get
            Return CType(Me("Compress"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("Compress") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property ExcludeMovies() As Boolean
        Get
            Return CType(Me("ExcludeMovies"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("ExcludeMovies") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property RemoveOriginal() As Boolean
        Get
            Return CType(Me("RemoveOriginal"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("RemoveOriginal") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ArchiveDestinationFolder() As String
        Get
            Return CType(Me("ArchiveDestinationFolder"), String)
        End Get
        Set(ByVal value As String)
            Me("ArchiveDestinationFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property BackupDestinationFolder() As String
        Get
            Return CType(Me("BackupDestinationFolder"), String)
        End Get
        Set(ByVal value As String)
            Me("BackupDestinationFolder") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property CopyToEmail() As Boolean
        Get
            Return CType(Me("CopyToEmail"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("CopyToEmail") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property IncludeSubject() As Boolean
        Get
            Return CType(Me("IncludeSubject"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("IncludeSubject") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property TreeViewWidth() As Integer
        Get
            Return CType(Me("TreeViewWidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("TreeViewWidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("2")> _
    Public Property ListViewWidth() As Integer
        Get
            Return CType(Me("ListViewWidth"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ListViewWidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property TreeViewVisible() As Boolean
        Get
            Return CType(Me("TreeViewVisible"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("TreeViewVisible") = value
        End Set
    End Property
End Class
End Namespace

Namespace My
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.EclipseBrowserWPF.My.MySettings
            Get
                Return Global.EclipseBrowserWPF.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
