Imports Normelia.A2.Foom.Models
Imports Normelia.A2.WpfUIControls

Namespace ViewModels
    ''' <summary>A saved watch as the watch list shows it and the flight search reads it.</summary>
    Public Class WatchViewModel
        Public Sub New(model As RouteSearchWatch)
            Me.Model = model
        End Sub

        Public ReadOnly Property Model As RouteSearchWatch

        Public Function GetText() As String
            Return Model.Text
        End Function

        Public Function GetLanguage() As String
            Return Model.Language
        End Function

        Public Function GetLocale() As LocaleInfo
            Return New LocaleInfo With {.CheckinDate = Model.Date}
        End Function
    End Class

    ''' <summary>An RSS item; its command opens the item's link in the browser.</summary>
    Public Class RssViewModel
        Public Sub New(item As RssModel, core As DesktopCore)
            Title = item.Title
            OpenCommand = New TXCommand("Open", Sub(p) core.NavigateTo(item.Link))
        End Sub

        Public ReadOnly Property Title As String
        Public ReadOnly Property OpenCommand As TXCommand
    End Class

    Public Class YellowPageViewModel
        Public Property Core As DesktopCore
        Public Property Title As String
        Public Property Description As String
        Public Property Address As String
    End Class
End Namespace
