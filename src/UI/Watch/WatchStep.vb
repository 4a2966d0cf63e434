' Lists the user's watches and lets the user reload all of them, filter them by city or open a map
' search for one watch. Load runs the watch query once, guarded by _isLoaded, and later refreshes
' come from AllWatchCommand, which goes through authentication first. The city command passes its
' text to DoWhatWhere, whose callback runs the search task with that text as the city id. Both
' tasks end in ShowWatches, which rebuilds the item view models.
Imports Normelia.A2.Foom.ViewModels
Imports Normelia.A2.WpfUIControls

Namespace UI.Watch
    Public Class WatchStep
        Inherits WpfUIControls.TXListStepItem

        Private _isLoaded As Boolean
        Private _watchTask As TXTask(Of Object, RouteSearchWatch())
        Private _searchTask As TXTask(Of Object, RouteSearchWatch())

        Public Sub New()
            _watchTask = New TXTask(Of Object, RouteSearchWatch())(AddressOf OnQueryStarting, AddressOf LoadQuery, AddressOf OnQueryCompleted, AddressOf OnQueryFailed) With {.Owner = Owner}
            _searchTask = New TXTask(Of Object, RouteSearchWatch())(AddressOf OnCityQueryStarting, AddressOf LoadQueryByCity, AddressOf OnCityQueryCompleted, AddressOf OnCityQueryFailed) With {.Owner = Owner}

            AllWatchCommand = New TXCommand("All watches", AddressOf LocalSearch)
            CityWatchCommand = New TXCommand("City watches", AddressOf WhatWhere)
            GotoCommand = New TXCommand("Search flights", AddressOf MapSearch)
        End Sub

        Public Overrides Sub Load(model As Object)
            ' Later Load calls do nothing, so returning to the step keeps the watches already
            ' shown; Reload is the path that refreshes them.
            If Not _isLoaded Then
                _isLoaded = True
                _watchTask.Execute()
            End If
        End Sub

        Public Property AllWatchCommand As TXCommand

        Public Property CityWatchCommand As TXCommand

        Public Property GotoCommand As TXCommand

        Private Sub ShowWatches(model As RouteSearchWatch())
            ' Each call replaces the items with a fresh array, and the three notifications make
            ' bindings refresh the list, its emptiness and its count.
            _itemsSource = model.Select(AddressOf CreateViewModel).ToArray()

            NotifyOfPropertyChange("ItemsSource")
            NotifyOfPropertyChange("HasItems")
            NotifyOfPropertyChange("ItemsCount")
        End Sub

        Private Sub OnQueryStarting(param As Object)
            Host.IsBusy = True
        End Sub

        Private Sub LoadQuery(param As Object)
            _watchTask.Result = StartModule.Core.WatchInventory.GetQuery()
        End Sub

        Private Sub OnQueryCompleted()
            ShowWatches(_watchTask.Result)

            Host.IsBusy = False
        End Sub

        Private Sub OnQueryFailed()
            Host.IsBusy = False
        End Sub

        Private Sub OnCityQueryStarting(param As Object)
            Host.IsBusy = True
        End Sub

        Private Sub LoadQueryByCity(param As Object)
            ' The search text from the city command arrives here as the task parameter.
            Dim cityId = CStr(param)

            ' The city result is stored on _watchTask.Result, which is the value
            ' OnCityQueryCompleted reads.
            _watchTask.Result = StartModule.Core.WatchInventory.GetQueryByCity(cityId)
        End Sub

        Private Sub OnCityQueryCompleted()
            ShowWatches(_watchTask.Result)

            Host.IsBusy = False
        End Sub

        Private Sub OnCityQueryFailed()
            Host.IsBusy = False
        End Sub

        Private Sub LocalSearch(param As Object)
            ' Reload runs only through the callback passed to DoActionWithAuthenticate.
            DoActionWithAuthenticate(AddressOf Reload)
        End Sub

        Private Sub Reload()
            _watchTask.Execute()
        End Sub

        Private Sub WhatWhere(param As Object)
            DoWhatWhere(AddressOf SearchWhatWhere, CStr(param))
        End Sub

        Private Sub SearchWhatWhere(txt As String)
            _searchTask.Execute(txt)
        End Sub

        Private Sub MapSearch(param As Object)
            ' DirectCast throws InvalidCastException if the command parameter is not a
            ' WatchViewModel.
            DoMapSearch(AddressOf ShowMapSearch, DirectCast(param, WatchViewModel))
        End Sub

        Private Sub ShowMapSearch(watch As WatchViewModel)
            ' The selected watch view model becomes the navigation parameter for the MapSearch
            ' target.
            Host.Navigate("MapSearch", watch)
        End Sub

        Private Function CreateViewModel(model As RouteSearchWatch) As WatchViewModel
            Return StartModule.Core.CreateWatchViewModel(model, ParentModel)
        End Function
    End Class
End Namespace
