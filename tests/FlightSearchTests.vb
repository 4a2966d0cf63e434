Imports System.ComponentModel
Imports Normelia.A2.Foom.UI.Flight

Public Class FlightSearchTests
    ''' <summary>
    ''' Set takes DepartDate from the locale's CheckinDate, so every search below departs on this
    ''' date.
    ''' </summary>
    Private Shared ReadOnly Locale As New LocaleInfo With {.CheckinDate = #1/10/2027#}

    Private Shared Function FlightNumbers(list As FlightList) As String()
        Return list.Flights.Select(Function(flight) flight.FlightNo).ToArray()
    End Function

    <Fact>
    Public Sub SetTakesARouteAndRefusesOtherText()
        Dim search As New RouteSearchViewModel()

        ' Spaces around the dash are dropped and the codes are upper-cased, so "pek - sha" becomes
        ' "PEK-SHA".
        Assert.True(search.Set("pek - sha", "en", Locale))
        Assert.Equal("PEK-SHA", search.Route)
        Assert.Equal(#1/10/2027#, search.DepartDate)

        ' Text that is no route makes Set return False and leaves the earlier Route in place.
        Assert.False(search.Set("Beijing", "en", New LocaleInfo()))
        Assert.Equal("PEK-SHA", search.Route)
    End Sub

    <Fact>
    Public Sub TheSearchGivesTheRoutesFlightsOneWayOrBothLegs()
        ' The search command fetches flights from the stub server, which must already be running.
        TestServer.EnsureStarted()
        Dim search As New RouteSearchViewModel()
        Dim flight As New FlightSearchStep()
        flight.Load(search)
        search.Set("PEK-SHA", "en", Locale)

        ' The step's command searches on the view model it was loaded with, so the results appear
        ' on search.
        flight.SearchCommand.Execute(Nothing)
        Assert.Equal({"CA1501", "MU5102"}, FlightNumbers(search.Outbound))
        Assert.Equal({#1/10/2027#, #1/12/2027#}, search.Outbound.Dates)
        ' With no ReturnDate the search is one way, and Inbound stays Nothing.
        Assert.Null(search.Inbound)

        ' Once a return date is set, the same command also fills Inbound with the return leg.
        search.ReturnDate = #1/14/2027#
        flight.SearchCommand.Execute(Nothing)
        Assert.Equal({"CA1502"}, FlightNumbers(search.Inbound))
        Assert.Null(search.ErrorMessage)
    End Sub

    <Fact>
    Public Sub ASearchOnTextThatIsNoRouteReportsTheError()
        Dim search As New RouteSearchViewModel With {.Route = "Beijing"}
        search.SearchCommand.Execute(Nothing)

        Assert.Contains("no route", search.ErrorMessage)
        ' The failure lands in ErrorMessage instead of escaping Execute, and no outbound list is
        ' made.
        Assert.Null(search.Outbound)
    End Sub

    <Fact>
    Public Sub TheStepRaisesTheViewModelsChangesAgain()
        Dim search As New RouteSearchViewModel()
        Dim flight As New FlightSearchStep()
        Dim raised As New List(Of String)
        flight.Load(search)
        ' The handler is attached after Load, so only changes made afterwards are recorded.
        AddHandler flight.PropertyChanged, Sub(sender As Object, e As PropertyChangedEventArgs) raised.Add(e.PropertyName)

        search.Route = "SHA-PEK"

        ' One change on the view model is raised once on the step, under the same property name.
        Assert.Equal({"Route"}, raised)
    End Sub
End Class
