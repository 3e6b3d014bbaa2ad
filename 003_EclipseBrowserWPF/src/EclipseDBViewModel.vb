' Wraps an XElement describing one database file and exposes its attributes as bindable properties
' that read and write the element directly, so Save just hands back that same element. The scheme
' name is resolved against the shared preferences' DBSchemes list, falling back to its first
' entry. Instances sort most recently opened first. SelectThisDBCommand makes a database current
' and points the browser at its folder. EclipseDBSchemeViewModel counts as equal to another scheme
' or to a plain string with the same name.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class EclipseDBViewModel : Implements IComparable, INotifyPropertyChanged

    ''' <summary>
    ''' Backing element; every property goes through its attributes, so edits land in the element
    ''' that Save returns.
    ''' </summary>
    Private MyXE As XElement
    Sub New(ByVal xe As XElement)
        MyXE = xe
    End Sub
    Friend ReadOnly Property FullPath As String
        Get
            Return MyXE.@PATH
        End Get
    End Property
    ReadOnly Property Name As String
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(FullPath)
        End Get
    End Property
    ReadOnly Property NameAndPath As String
        Get
            ' Derived from the PATH attribute, e.g. "C:\data\wells.db" gives Name "wells",
            ' FolderPath "C:\data" and "wells (C:\data)" here.
            Return Name + " (" + FolderPath + ")"
        End Get
    End Property
    ReadOnly Property FolderPath As String
        Get
            Return IO.Path.GetDirectoryName(FullPath)
        End Get
    End Property
    Public Property LastOpened As DateTime
        Get
            ' Read and written in the current culture's default DateTime text; a missing
            ' LASTOPENED attribute makes Parse throw.
            Return DateTime.Parse(MyXE.@LASTOPENED)
        End Get
        Set(value As DateTime)
            MyXE.@LASTOPENED = value.ToString
        End Set
    End Property
    Property ForceRefresh As Boolean
        Get
            ' A missing attribute is handed to GetBoolean with False as the fallback.
            Return EclipseBrowser.Globals.GetBoolean(MyXE.@ForceRefresh, False)
        End Get
        Set(value As Boolean)
            ' Stored as "True" or "False"; the change is announced and then the whole preferences
            ' set is saved, so each toggle persists at once.
            MyXE.@ForceRefresh = value.ToString
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ForceRefresh"))
            EclipseBrowser.Globals.SharedPreferencesViewModel.Save() 'save prefs when changes
        End Set
    End Property

    Public ReadOnly Property IconImage As Image
        Get
            ' A new Image is built on every read, sharing the Source of the "proEclipse12"
            ' resource, which must exist on CurrentBrowser.
            Dim img = New System.Windows.Controls.Image()
            img.Source = EclipseBrowser.Globals.CurrentBrowser.Resources("proEclipse12").Source

            Return img

        End Get
    End Property

    ''' <summary>
    ''' Orders by LastOpened descending: if the other was opened an hour later this returns 1,
    ''' placing this one after it. Equal times or a non-EclipseDBViewModel argument give 0.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim other = TryCast(obj, EclipseDBViewModel)
        If other IsNot Nothing Then
            If other.LastOpened > LastOpened Then Return 1 'put more recent up first
            If other.LastOpened < LastOpened Then Return -1 'put more recent up first
        End If
        Return 0
    End Function

    Public ReadOnly Property SelectThisDB As Input.ICommand
        Get
            ' A fresh command on each read; it gets the view model through its parameter rather
            ' than holding it.
            Return New SelectThisDBCommand
        End Get
    End Property

    Property Scheme As EclipseDBSchemeViewModel
        Get

            ' Linear search by the SCHEME attribute; no match, including a missing attribute,
            ' falls back to DBSchemes(0), so that list must not be empty.
            For Each s As EclipseDBSchemeViewModel In EclipseBrowser.Globals.SharedPreferencesViewModel.DBSchemes
                If s.Name = MyXE.@SCHEME Then
                    Return s
                End If
            Next
            Return CType(EclipseBrowser.Globals.SharedPreferencesViewModel.DBSchemes(0), EclipseDBSchemeViewModel)
        End Get
        Set(value As EclipseDBSchemeViewModel)

            ' Nothing becomes the first scheme, and a name not yet in the shared list is added
            ' before it is stored.
            If value Is Nothing Then value = CType(EclipseBrowser.Globals.SharedPreferencesViewModel.DBSchemes(0), EclipseDBSchemeViewModel)
            If EclipseBrowser.Globals.SharedPreferencesViewModel.DBSchemes.IndexOf(value.Name) < 0 Then
                EclipseBrowser.Globals.SharedPreferencesViewModel.AddScheme(value)
            End If
            If value IsNot Nothing Then
                MyXE.@SCHEME = value.Name
            End If
            ' Announces the change, but unlike ForceRefresh this does not save the preferences.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Scheme"))
        End Set
    End Property

    Public Function Save() As XElement
        Return MyXE
    End Function


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class
Public Class EclipseDBSchemeViewModel : Implements INotifyPropertyChanged
    Public Sub New(name As String)
        MyName = name
    End Sub
    Private MyName As String
    Public Property Name As String
        Get
            Return MyName
        End Get
        Set(value As String)
            MyName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    ''' <summary>
    ''' A String matches on Name alone, so a scheme compares equal to its own name text.
    ''' </summary>
    Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is String Then
            Return CStr(obj) = Name
        ElseIf TypeOf obj Is EclipseDBSchemeViewModel Then
            Return CType(obj, EclipseDBSchemeViewModel).Name = Name
        End If
        Return MyBase.Equals(obj)
    End Function
    ''' <summary>
    ''' Lets controls and string conversions show the scheme by its name.
    ''' </summary>
    Overrides Function ToString() As String
        Return Name
    End Function

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
Public Class SelectThisDBCommand : Implements System.Windows.Input.ICommand
    Public Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        ' The parameter must be an EclipseDBViewModel; TryCast gives Nothing for anything else,
        ' and EDB.FolderPath then throws. The current DB is set before the folder changes.
        Dim EDB As EclipseDBViewModel = TryCast(parameter, EclipseDBViewModel)
        EclipseBrowser.Globals.SharedPreferencesViewModel.CurrentDB = EDB
        EclipseBrowser.Globals.CurrentBrowser.SetCurrentFolder(EDB.FolderPath, True)
    End Sub
End Class
