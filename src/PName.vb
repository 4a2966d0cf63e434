''' <summary>
''' Property and command names, and the hotel pages: each page is an HTML document, since the
''' browser shows it with NavigateToString.
''' </summary>
Public NotInheritable Class PName
    Public Const LocationUrlProperty As String = "LocationUrl"
    Public Const Url As String = "Url"
    Public Const GoBack As String = "Back"
    Public Const GoForward As String = "Forward"
    Public Const HotelHome As String = "Hotels"
    Public Const HotelNameSearch As String = "Search by name"
    Public Const BrowseByCountry As String = "Browse by country"
    Public Const FCaptions As String = "<html><body><h1>Hotels</h1><p>Search a hotel by its name, or browse the hotels of a country.</p></body></html>"
    Public Const HotelNameSearchUrl As String = "<html><body><h1>Search by name</h1><form><input name=""name"" placeholder=""Hotel name""/></form></body></html>"
    Public Const BrowseByCountryUrl As String = "<html><body><h1>Browse by country</h1><ul><li>China</li><li>France</li><li>Japan</li></ul></body></html>"
End Class
