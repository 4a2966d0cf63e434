Imports Normelia.A2.Foom.UI

Public Class RssStepTests
    Private ReadOnly _host As New TestHost()
    Private ReadOnly _rss As RssStep

    Public Sub New()
        TestServer.EnsureStarted()
        _rss = New RssStep With {.Host = _host}
        ' The page size is set before Load, so the first load already fetches two items per page.
        _rss.DataPager.PageSize = 2
        _rss.Load(Nothing)
    End Sub

    Private Function Titles() As String()
        Return _rss.ItemsSource.Cast(Of RssViewModel)().Select(Function(item) item.Title).ToArray()
    End Function

    Private Function Command(name As String) As TXCommand
        Return _rss.ListCommands.Single(Function(c) c.Name = name)
    End Function

    <Fact>
    Public Sub LoadGivesTheFirstPageAndTheSectionsInSortOrder()
        Assert.Equal({"Beijing to Shanghai from 480", "Two nights on the Bund"}, Titles())
        ' "Add new rss page" comes first, then the sections sorted by name.
        Assert.Equal({"Add new rss page", "Flight deals", "Hotel deals", "Tours"}, _rss.ListCommands.Select(Function(c) c.Name))
        ' Past the add command, each section command carries its own type.
        Assert.Equal({"flight", "hotel", "tour"}, _rss.ListCommands.Skip(1).Select(Function(c) c.CType))
        ' The host's busy flag is cleared once loading ends.
        Assert.False(_host.IsBusy)
    End Sub

    <Fact>
    Public Sub APageActionLoadsThatPageAndASectionStartsOnItsFirst()
        _rss.DataPager.NextCommand.Execute(Nothing)
        ' Pages count from zero, so one Next lands on page 1.
        Assert.Equal(1, _rss.DataPager.CurrentPage)
        Assert.Equal({"Guangzhou weekend fares", "Great Wall day tour"}, Titles())

        Command("Flight deals").Execute(Nothing)
        ' Choosing a section goes back to page 0 and lists only that section's items.
        Assert.Equal(0, _rss.DataPager.CurrentPage)
        Assert.Equal({"Beijing to Shanghai from 480", "Guangzhou weekend fares"}, Titles())
    End Sub

    <Fact>
    Public Sub AFailingSectionLoadReportsTheErrorAndClearsTheBusyFlag()
        Command("Add new rss page").Execute(Nothing)
        ' Choosing the add command raises no error by itself.
        Assert.False(_rss.HasError)
        Assert.False(_host.IsBusy)

        _rss.Load(Nothing)
        ' The Load that follows fails, sets HasError and still clears the busy flag.
        Assert.True(_rss.HasError)
        Assert.False(_host.IsBusy)
    End Sub
End Class
