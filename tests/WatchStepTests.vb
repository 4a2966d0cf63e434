Imports Normelia.A2.Foom.UI.Watch

Public Class WatchStepTests
    Private ReadOnly _host As New TestHost()
    Private ReadOnly _watches As WatchStep

    Public Sub New()
        TestServer.EnsureStarted()
        ' Host is set before Load, since the step reports busy state and navigation through it.
        _watches = New WatchStep With {.Host = _host}
        _watches.Load(Nothing)
    End Sub

    Private Function Texts() As String()
        Return _watches.ItemsSource.Cast(Of WatchViewModel)().Select(Function(watch) watch.GetText()).ToArray()
    End Function

    <Fact>
    Public Sub LoadListsEveryWatch()
        ' The stub server's watches are listed in the order it returns them, shown as route text.
        Assert.Equal({"PEK-SHA", "SHA-PEK", "CAN-PEK"}, Texts())
        Assert.False(_host.IsBusy)
    End Sub

    <Fact>
    Public Sub TheCityCommandListsOnlyThatCitysWatches()
        ' The city matches the departure code only: "SHA" keeps "SHA-PEK" but not "PEK-SHA".
        _watches.CityWatchCommand.Execute("SHA")
        Assert.Equal({"SHA-PEK"}, Texts())

        _watches.CityWatchCommand.Execute("NOWHERE")
        ' An unknown city gives an empty list rather than an error.
        Assert.Empty(Texts())
    End Sub

    <Fact>
    Public Sub TheReloadRunsOnlyForASignedInUser()
        _watches.CityWatchCommand.Execute("SHA")

        ' TestHost starts unauthenticated, so this reload does nothing and the city filter stays.
        _watches.AllWatchCommand.Execute(Nothing)
        Assert.Equal({"SHA-PEK"}, Texts())

        _host.IsAuthenticated = True
        _watches.AllWatchCommand.Execute(Nothing)
        Assert.Equal(3, Texts().Length)
    End Sub

    <Fact>
    Public Sub TheGotoCommandNavigatesToTheMapSearchWithThatWatch()
        Dim watch = _watches.ItemsSource.Cast(Of WatchViewModel)().First()
        _watches.GotoCommand.Execute(watch)

        ' "MapSearch" is the name the workspace gives the Flight module's first step, and the
        ' watch itself is the parameter.
        Assert.Equal({("MapSearch", CObj(watch))}, _host.Navigations)
        ' After the command, the watch's locale carries the check-in date.
        Assert.Equal(#1/10/2027#, watch.GetLocale().CheckinDate)
    End Sub
End Class
