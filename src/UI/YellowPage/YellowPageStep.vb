' Fills a list step with a fixed set of eight sample yellow-page entries instead of loading data.
Imports Normelia.A2.Foom.ViewModels

Namespace UI.YellowPage
    Public Class YellowPageStep
        Inherits WpfUIControls.TXListStepItem

        Public Sub New()
        End Sub

        Public Overrides Sub Load(model As Object)
            ' The list is built only while _model is Nothing.
            If _model Is Nothing Then
                Dim list = New List(Of YellowPageViewModel)

                ' Every entry shares StartModule.Core and the same description and address. Only
                ' the titles vary, and two of the titles appear three times each.
                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "CarRental Basic", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})
                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "Five Star CarRental", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})

                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "So Star HotepRental", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})
                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "Ten Star Book", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})

                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "So Star HotepRental", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})
                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "Ten Star Book", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})

                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "Ten Star Book", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})

                list.Add(New YellowPageViewModel With {.Core = StartModule.Core, .Title = "So Star HotepRental", .Description = "This is a test of Booking 001", .Address = "1, 34 Example Road"})

                ' After the direct field assignment, the notifications tell bindings to reread
                ' ItemsSource, HasItems and ItemsCount.
                _itemsSource = list

                NotifyOfPropertyChange("ItemsSource")
                NotifyOfPropertyChange("HasItems")
                NotifyOfPropertyChange("ItemsCount")
            End If
        End Sub

    End Class
End Namespace
