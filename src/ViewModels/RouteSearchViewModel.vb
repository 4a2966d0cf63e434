Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows
Imports Normelia.A2.Foom.Models
Imports Normelia.A2.Workspace
Imports Normelia.A2.WpfUIControls

Namespace ViewModels
    ''' <summary>
    ''' A flight search on a route such as "PEK-SHA": one way on DepartDate, or both legs when
    ''' ReturnDate is set.
    ''' </summary>
    Public Class RouteSearchViewModel
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Three letters on each side, with spaces allowed around them and the dash. " pek - sha "
        ''' matches "pek" and "sha"; "PEKSHA" and "PEKX-SHA" do not.
        ''' </summary>
        Private Shared ReadOnly RoutePattern As New Regex("^\s*([A-Za-z]{3})\s*-\s*([A-Za-z]{3})\s*$")
        Private _route As String
        ''' <summary>
        ''' A new search is one-way and departs today until ReturnDate is set.
        ''' </summary>
        Private _departDate As Date = Date.Today
        Private _returnDate As Date?

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New()
            ' Search is the work, OnSearched is completed and OnSearchFailed is failed. Once
            ' SetView has run, the work runs in the background and both callbacks come back on the
            ' view's thread.
            SearchCommand = New TXTaskCommand("Search", AddressOf Search, AddressOf OnSearched, AddressOf OnSearchFailed)
            ' Share commands have no failed callback. An exception from NavigateTo is thrown again
            ' where completed would have run.
            WeiboShareCommand = New TXTaskCommand("WeiboShare", Sub(p) Share("https://service.weibo.com/share/share.php?title="))
            QQSpaceShareCommand = New TXTaskCommand("QQSpaceShare", Sub(p) Share("https://sns.qzone.qq.com/cgi-bin/qzshare/cgi_qzshare_onekey?summary="))
            ' There is no work, only a completed step. Clipboard.SetText needs an STA thread,
            ' which it gets from the dispatcher after SetView, or from a calling UI thread before
            ' it.
            PasteBoardShareCommand = New TXTaskCommand("PasteBoardShare", Nothing, Sub() Clipboard.SetText(ShareText))
        End Sub

        Public ReadOnly Property SearchCommand As TXTaskCommand
        Public ReadOnly Property WeiboShareCommand As TXTaskCommand
        Public ReadOnly Property QQSpaceShareCommand As TXTaskCommand
        Public ReadOnly Property PasteBoardShareCommand As TXTaskCommand
        Public ReadOnly Property Outbound As FlightList
        ''' <summary>The return leg; Nothing for a one-way search.</summary>
        Public ReadOnly Property Inbound As FlightList
        Public ReadOnly Property ErrorMessage As String

        Public Property Route As String
            Get
                Return _route
            End Get
            Set(value As String)
                ' Raises the change even when the value is the same.
                _route = value
                Raise("Route")
            End Set
        End Property

        Public Property DepartDate As Date
            Get
                Return _departDate
            End Get
            Set(value As Date)
                _departDate = value
                Raise("DepartDate")
            End Set
        End Property

        Public Property ReturnDate As Date?
            Get
                Return _returnDate
            End Get
            Set(value As Date?)
                _returnDate = value
                Raise("ReturnDate")
            End Set
        End Property

        ''' <summary>The search's results come back on the view's thread.</summary>
        Public Sub SetView(element As UIElement)
            ' Must run before a command executes if the work is to leave the calling thread; every
            ' task gets the same element's Dispatcher.
            For Each command As TXTaskCommand In {SearchCommand, WeiboShareCommand, QQSpaceShareCommand, PasteBoardShareCommand}
                command.Task.UISyncContext = element.Dispatcher
            Next
        End Sub

        ''' <summary>Puts a watch's route and date into a one-way search; False when text is no route.</summary>
        Public Function [Set](text As String, language As String, locale As LocaleInfo) As Boolean
            ' A Nothing text is matched as empty and fails.
            Dim match = RoutePattern.Match(If(text, ""))
            If Not match.Success Then Return False
            ' For example, " pek - sha" becomes "PEK-SHA".
            Route = $"{match.Groups(1).Value}-{match.Groups(2).Value}".ToUpperInvariant()
            ' The locale comes from WatchViewModel.GetLocale, so this is the watch's Date.
            DepartDate = locale.CheckinDate
            ReturnDate = Nothing
            Return True
        End Function

        Private Sub Search(param As Object)
            Dim match = RoutePattern.Match(If(Route, ""))
            ' Thrown inside the task's work, so it reaches OnSearchFailed, not the caller.
            If Not match.Success Then Throw New FormatException($"""{Route}"" is no route such as PEK-SHA.")
            Dim from = match.Groups(1).Value.ToUpperInvariant(), [to] = match.Groups(2).Value.ToUpperInvariant()
            ' The backing fields are set without raising changes; OnSearched raises them
            ' afterwards on the completed path.
            _Outbound = GetFlights(from, [to], DepartDate)
            _Inbound = If(ReturnDate.HasValue, GetFlights([to], from, ReturnDate.Value), Nothing)
        End Sub

        Private Shared Function GetFlights(from As String, [to] As String, day As Date) As FlightList
            ' A failure here, such as a Core with no service, reaches OnSearchFailed like any
            ' other failure of the search.
            Dim service = StartModule.Core.GetService(StartModule.Core)
            Return service.GetJson(Of FlightList)("flights", "from", from, "to", [to], "date", day.ToString("yyyy-MM-dd"))
        End Function

        Private Sub OnSearched()
            ' Clears the message of an earlier failed search.
            _ErrorMessage = Nothing
            Raise("Outbound", "Inbound", "ErrorMessage")
        End Sub

        Private Sub OnSearchFailed(ex As Exception)
            ' The FormatException from Search has no inner exception, so its own message is shown.
            _ErrorMessage = ex.ToLatestMessage()
            Raise("ErrorMessage")
        End Sub

        Private ReadOnly Property ShareText As String
            Get
                ' For example, "PEK-SHA" plus the depart date, followed by " / " and the return
                ' date only when ReturnDate has a value.
                Return $"{Route} {DepartDate:yyyy-MM-dd}" & If(ReturnDate.HasValue, $" / {ReturnDate:yyyy-MM-dd}", "")
            End Get
        End Property

        Private Sub Share(address As String)
            ' The escaped text makes the spaces and the slash survive as a single query value.
            StartModule.Core.NavigateTo(address & Uri.EscapeDataString(ShareText))
        End Sub

        Private Sub Raise(ParamArray names As String())
            For Each name In names
                RaiseEvent PropertyChanged(Me, PropertyChangedCachedEventArgs.Create(name))
            Next
        End Sub
    End Class
End Namespace
