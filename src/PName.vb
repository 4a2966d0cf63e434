''' <summary>
''' Property and command names, and the URLs of the hotel pages that the browser navigates to.
''' </summary>
Public NotInheritable Class PName
    Public Const LocationUrlProperty As String = "LocationUrl"
    Public Const Url As String = "Url"
    Public Const GoBack As String = "Back"
    Public Const GoForward As String = "Forward"
    Public Const HotelHome As String = "Hotels"
    Public Const HotelNameSearch As String = "Search by name"
    Public Const BrowseByCountry As String = "Browse by country"
    Public Const HotelHomeUrl As String = "http://hotels.example/"
    Public Const HotelNameSearchUrl As String = "http://hotels.example/search"
    Public Const BrowseByCountryUrl As String = "http://hotels.example/countries"
End Class
