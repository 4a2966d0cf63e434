' Two step items that each hold a route search view model. FlightContainerStep resolves the view
' model from the container on its first Load; on later loads given a WatchViewModel, it copies
' that watch's text, language and locale into the search and runs it if the copy is accepted.
' FlightSearchStep instead takes the object passed to Load as its step model, routes that model's
' property changes to a SearchStepContext, and exposes the model's search and share commands.
Imports System.ComponentModel
Imports System.Windows
Imports Normelia.A2.Foom.ViewModels
Imports Normelia.A2.WpfUIControls

Namespace UI.Flight
Public Class FlightContainerStep
	Inherits StepItem

	Public Overloads Overrides Sub Load(ByVal model As Object)
		' The first Load builds the view model, and any later Load is treated as a request to
		' search.
		If Me._model Is Nothing Then
			Dim mdl = StartModule.Core.ResolveType(Of RouteSearchViewModel)(Me.Name)
			If TypeOf model Is UIElement Then
				mdl.SetView(DirectCast(model, UIElement))
			End If
			Me._model = mdl
		Else
			If TypeOf model Is WatchViewModel Then
				Dim vm = DirectCast(model, WatchViewModel)
				Dim searchModel = Me.SearchViewModel
				' The Boolean from Set gates the search, so a watch whose values are refused
				' starts no search.
				If searchModel.Set(vm.GetText, vm.GetLanguage, vm.GetLocale) Then
					searchModel.SearchCommand.Execute(Nothing)
				End If
			End If
		End If
	End Sub

	Public ReadOnly Property SearchViewModel As RouteSearchViewModel
		Get
			Return DirectCast(Me._model, RouteSearchViewModel)
		End Get
	End Property

	Public Overrides ReadOnly Property Model As Object
		Get
			Return Me.StepModel
		End Get
	End Property

End Class

Partial Public Class FlightSearchStep
	Inherits StepItem

	Public Overrides Sub Load(ByVal model As Object)
		If Me._model Is Nothing Then
			Dim context As New SearchStepContext()
			context.Owner = Me
			Me.StepModel = model
			context.ViewModel = Me.SearchViewModel
			AddHandler context.ViewModel.PropertyChanged, AddressOf context.OnViewModelPropertyChanged
		End If
	End Sub

	Public Overrides ReadOnly Property Model As Object
		Get
			Return Me.StepModel
		End Get
	End Property

	Public ReadOnly Property SearchViewModel As RouteSearchViewModel
		Get
			' DirectCast passes Nothing through, but it throws if the step model is some other
			' type.
			Return DirectCast(Me.StepModel, RouteSearchViewModel)
		End Get
	End Property

	Public ReadOnly Property SearchCommand As TXTaskCommand
		Get
			Return Me.SearchViewModel.SearchCommand
		End Get
	End Property

	Public ReadOnly Property WeiboShareCommand As TXTaskCommand
		Get
			Return Me.SearchViewModel.WeiboShareCommand
		End Get
	End Property

	Public ReadOnly Property QQSpaceShareCommand As TXTaskCommand
		Get
			Return Me.SearchViewModel.QQSpaceShareCommand
		End Get
	End Property

	Public ReadOnly Property PasteBoardShareCommand As TXTaskCommand
		Get
			Return Me.SearchViewModel.PasteBoardShareCommand
		End Get
	End Property

	Partial Friend Class SearchStepContext
		Public ViewModel As RouteSearchViewModel
		Public Owner As FlightSearchStep
	End Class

End Class
End Namespace
