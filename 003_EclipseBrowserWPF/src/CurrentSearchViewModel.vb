''' <summary>
''' Builds the state for one running search from a node tree view model and a query view model. The
''' tree's default member, indexed by the query view model, supplies a results container. That
''' container is emptied before a CurrentSearch is built from the query and the container's node,
''' and the search's variables are then described on it. SelectSearchNode marks the container
''' selected.
''' </summary>
Class CurrentSearchViewModel

    Private MyCurrentSearch As EclipseBrowser.CurrentSearch
    Public Property SearchViewModel As SearchQueryViewModel
    Public Property NodeToSearchViewModel As EclipseBrowser.EclipseNodeTreeViewModel
    Public Property SearchResultsViewModel As EclipseBrowser.EclipseNodeSearchContainerViewModel

    
    Public ReadOnly Property CurrentSearch As EclipseBrowser.CurrentSearch
        Get
            Return MyCurrentSearch
        End Get
    End Property
    Sub New(entvm As EclipseBrowser.EclipseNodeTreeViewModel, sqvm As SearchQueryViewModel)

        SearchViewModel = sqvm
        NodeToSearchViewModel = entvm
        SearchResultsViewModel = entvm(sqvm)
        SearchResultsViewModel.ClearChildren()

        MyCurrentSearch = New EclipseBrowser.CurrentSearch(sqvm.GetSearchQuery, SearchResultsViewModel.GetEclipseNode)

        SearchResultsViewModel.AddVariableDescriptions(MyCurrentSearch.Variables)

    End Sub

    Sub SelectSearchNode()
        SearchResultsViewModel.IsSelected = True
    End Sub
End Class
