Imports Normelia.A2.Foom.UI.YellowPage

Public Class YellowPageStepTests
    <Fact>
    Public Sub LoadListsTheEightSampleEntriesInOrder()
        Dim stepItem As New YellowPageStep()
        ' Load fills the list with eight sample entries in a fixed order, some titles repeating.
        stepItem.Load(Nothing)

        Assert.Equal({"CarRental Basic", "Five Star CarRental", "So Star HotepRental", "Ten Star Book",
                      "So Star HotepRental", "Ten Star Book", "Ten Star Book", "So Star HotepRental"},
                     stepItem.ItemsSource.Cast(Of YellowPageViewModel)().Select(Function(entry) entry.Title))
        ' ItemsCount matches the eight listed entries.
        Assert.Equal(8, stepItem.ItemsCount)
    End Sub
End Class
