Imports System.ComponentModel
Imports Normelia.A2.Foom.UI.Hotel

Public Class HotelSearchStepTests
    <Fact>
    Public Sub EachCommandShowsItsPageAndALaterLoadKeepsTheChosenOne()
        Dim hotel As New HotelSearchStep()
        Dim raised As New List(Of String)
        ' The handler is attached before the first Load, so every Url notification is counted.
        AddHandler hotel.PropertyChanged, Sub(sender As Object, e As PropertyChangedEventArgs) raised.Add(e.PropertyName)

        hotel.Load(Nothing)
        Assert.Equal(PName.HotelHomeUrl, hotel.Url)

        hotel.HotelNameSearchCommand.Execute(Nothing)
        ' A Load after a command keeps the page that command chose instead of going back to the
        ' home page.
        hotel.Load(Nothing)
        Assert.Equal(PName.HotelNameSearchUrl, hotel.Url)

        hotel.BrowseByCountryCommand.Execute(Nothing)
        Assert.Equal(PName.BrowseByCountryUrl, hotel.Url)
        hotel.HotelHomeCommand.Execute(Nothing)
        Assert.Equal(PName.HotelHomeUrl, hotel.Url)

        ' The five calls above set the page, and exactly four Url notifications must come of them.
        Assert.Equal(4, raised.Where(Function(name) name = PName.Url).Count())
        ' Each page constant must be an absolute URL.
        Assert.All({PName.HotelHomeUrl, PName.HotelNameSearchUrl, PName.BrowseByCountryUrl}, Sub(page) Assert.True(Uri.IsWellFormedUriString(page, UriKind.Absolute)))
    End Sub
End Class
