''' <summary>
''' Closing the window cancels archiving on its ArchiveViewModel data context.
''' </summary>
Class ArchiveWindow
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        CType(DataContext, ArchiveViewModel).CancelArchiving()
    End Sub
End Class
