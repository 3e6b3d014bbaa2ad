' Base for node commands that holds either a list of nodes or a single node, depending on the
' constructor used, with the other left as Nothing, and offers a yes/no prompt.
Imports System.Windows

Namespace EclipseBrowser

    Friend MustInherit Class FileCommandBase
        Protected MyNodes As List(Of EclipseNodeViewModel) = Nothing
        Protected MyNode As EclipseNodeViewModel = Nothing

        ''' <summary>
        ''' The menu item's header text plus "?" becomes the question, so header "Delete" asks
        ''' "Delete?"; only Yes returns True, while No or closing the box returns False.
        ''' </summary>
        Protected Function AskConfirmation(ByVal mi As Controls.MenuItem, ByVal caption As String) As Boolean

            If System.Windows.MessageBox.Show((If(TypeOf mi.Header Is Controls.TextBlock, TryCast(mi.Header, Controls.TextBlock).Text, mi.Header.ToString)) & "?", caption, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                Return True
            Else
                Return False
            End If

        End Function

        Protected Sub New(ByVal nodes As List(Of EclipseNodeViewModel))
            MyNodes = nodes
        End Sub

        Protected Sub New(ByVal node As EclipseNodeViewModel)
            MyNode = node
        End Sub

    End Class

End Namespace
