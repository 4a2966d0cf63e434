' A hotel step that selects a page by URL. Each of its three list commands sets Url to a fixed
' address, and every Url assignment raises a property notification. Load picks the home address
' only on the first call, but it builds a fresh step model on every call.
Imports System.Windows
Imports Normelia.A2.WpfUIControls

Namespace UI.Hotel
Public Class HotelSearchStep
	Inherits TXListStepItem

	Private _isLoaded As Boolean
	Private _url As String

	Public Sub New()
		MyBase.New()
		Me.HotelHomeCommand = New TXCommand(PName.HotelHome, AddressOf ShowHotelHome)
		Me.HotelNameSearchCommand = New TXCommand(PName.HotelNameSearch, AddressOf ShowHotelNameSearch)
		Me.BrowseByCountryCommand = New TXCommand(PName.BrowseByCountry, AddressOf ShowBrowseByCountry)
		Me._listCommands.Add(Me.HotelHomeCommand)
		Me._listCommands.Add(Me.HotelNameSearchCommand)
		Me._listCommands.Add(Me.BrowseByCountryCommand)
	End Sub

	Public Overrides Sub Load(ByVal model As Object)
		If Not Me._isLoaded Then
			Me._isLoaded = True
			Me.Url = PName.HotelHomeUrl
		End If
		' This runs on every Load, so the step model is replaced even when the URL is kept.
		Me.StepModel = Me.CreateModel()
	End Sub

	Public Property Url As String
		Get
			Return Me._url
		End Get
		Set(ByVal value As String)
			' There is no equality check, so assigning the same address again still raises the
			' notification.
			Me._url = value
			Me.OnPropertyChanged(PName.Url)
		End Set
	End Property

	Public Property HotelHomeCommand As TXCommand
	Public Property HotelNameSearchCommand As TXCommand
	Public Property BrowseByCountryCommand As TXCommand

	Private Sub ShowHotelHome()
		Me.Url = PName.HotelHomeUrl
	End Sub

	Private Sub ShowHotelNameSearch()
		Me.Url = PName.HotelNameSearchUrl
	End Sub

	Private Sub ShowBrowseByCountry()
		Me.Url = PName.BrowseByCountryUrl
	End Sub

End Class
End Namespace
