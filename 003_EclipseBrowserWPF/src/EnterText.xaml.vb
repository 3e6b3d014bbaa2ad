' A modal text-entry dialog: the caller sets SchemeName before showing it, and Window_Loaded
' copies that into the text box, selected and focused. OK writes the text back to SchemeName, sets
' OKClicked and closes. Cancel closes with both left unchanged, so callers check OKClicked
' afterwards.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Interaction logic for EnterText.xaml
''' </summary>
Partial Public Class EnterText
    Inherits Window

    Public OKClicked As Boolean = False
    Public SchemeName As String = ""
    Private _LabelText As String
    Property LabelText As String
        Get
            Return _LabelText
        End Get
        Set(ByVal value As String)
            _LabelText = value
        End Set
    End Property


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.DataContext = Me
    End Sub
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        OKClicked = True
        SchemeName = SearchSchemeName.Text
        Close()
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        SearchSchemeName.Text = SchemeName
        SearchSchemeName.SelectAll()
        Keyboard.Focus(SearchSchemeName)
    End Sub
End Class
