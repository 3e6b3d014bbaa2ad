Namespace EclipseBrowser

    ''' <summary>
    ''' A column header's text as a new TextBlock; one way only.
    ''' </summary>
    Friend Class StringToTextBlockConverter
        Implements System.Windows.Data.IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return New Controls.TextBlock With {.Text = If(value, "").ToString}
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function

    End Class

    ''' <summary>
    ''' Owns a list's EclipseAllColumnsViewModel and rebuilds GridView.Columns from it on every
    ''' change of its shown columns. CurrentColumns is the one last created, which the column
    ''' commands and the list export use.
    ''' </summary>
    Friend Class GridViewColumnCollectionBehaviour

        Friend Shared CurrentColumns As EclipseAllColumnsViewModel
        Private MyGridView As Controls.GridView

        Public ReadOnly Property SourceCollection As New EclipseAllColumnsViewModel

        Public Sub New(ByVal gridView As Controls.GridView)
            MyGridView = gridView
            CurrentColumns = SourceCollection
            AddHandler DirectCast(SourceCollection.SourceCollection, Specialized.INotifyCollectionChanged).CollectionChanged, AddressOf ColumnsChanged
            ColumnsChanged(Nothing, Nothing)
        End Sub

        Private Sub ColumnsChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs)
            MyGridView.Columns.Clear()
            For Each mColumn As EclipseColumnViewModel In SourceCollection.SourceCollection
                MyGridView.Columns.Add(mColumn.Column)
            Next
        End Sub

    End Class

End Namespace
