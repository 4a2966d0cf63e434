' Shows RSS items for a section in a paged list and builds one list command per section. Load runs
' the section task, whose worker fetches both the section list and an RSS page, so one background
' pass fills the step; OnSectionsLoaded then shows the items and adds the commands. A section
' command calls LoadSection, which resets paging and runs only the RSS task, and pager actions
' rerun that task for the chosen page. Both tasks set Host.IsBusy on start and clear it when they
' finish or fail.
Imports System.Collections.ObjectModel
Imports Normelia.A2.Foom.Models
Imports Normelia.A2.Foom.ViewModels
Imports Normelia.A2.WpfUIControls
Imports Normelia.A2.WpfUIControls.TXDataPager

Namespace UI
    Public Class RssStep
        Inherits TXListStepItem

        ''' <summary>
        ''' Fetch delegates bound to the service in the constructor; the RSS one takes a section
        ''' key, a page index and a page size.
        ''' </summary>
        Private _getRssList As Func(Of String, UInteger, UInteger, RssList)
        Private _getSectionList As Func(Of String, SectionList)

        ''' <summary>
        ''' Key of the section being shown; it stays Nothing until a section command runs
        ''' LoadSection, so the first Load fetches with a Nothing key.
        ''' </summary>
        Private _sectionKey As String

        Private _sectionTask As TXTask(Of Object, SectionList)
        Private _rssTask As TXTask(Of Object, RssList)

        Public Sub New()
            _sectionTask = New TXTask(Of Object, SectionList)(AddressOf OnSectionsStarting, AddressOf LoadSections, AddressOf OnSectionsLoaded, AddressOf OnSectionsFailed) With {.Owner = Owner}

            _rssTask = New TXTask(Of Object, RssList)(AddressOf OnRssStarting, AddressOf LoadRss, AddressOf OnRssLoaded, AddressOf OnRssFailed) With {.Owner = Owner}

            Dim service = StartModule.Core.GetService(StartModule.Core)
            _getRssList = AddressOf service.GetRssList
            _getSectionList = AddressOf service.GetSectionList
        End Sub

        Public Overrides Sub Load(model As Object)
            _sectionTask.Execute()
        End Sub

        Private Sub LoadSection(sectionKey As String)
            _sectionKey = sectionKey

            ' A newly chosen section starts at its first page; without this the previous section's
            ' page index would be requested.
            DataPager.CurrentPage = 0
            _rssTask.Execute()
        End Sub

        Protected Overrides Sub OnDataPageAction(commandArg As ActionCommand)
            DataPager.CurrentPage = commandArg.PageIndex
            _rssTask.Execute()
        End Sub

        Protected Overrides Function ConvertItemsSource() As IEnumerable
            Dim result As IEnumerable(Of RssViewModel)
            Dim model = DirectCast(_modelList, RssList)
            result = {}

            ' A Nothing or empty Items list leaves result as the empty array, so the binding still
            ' gets an empty collection.
            If model.Items IsNot Nothing Then
                If model.Items.Count > 0 Then
                    result = From item In model.Items Select CreateViewModel(item)
                End If
            End If

            Return New ObservableCollection(Of RssViewModel)(result)
        End Function

        Private Function CreateViewModel(item As RssModel) As RssViewModel
            Return New RssViewModel(item, StartModule.Core)
        End Function

        Public Overrides ReadOnly Property ListCommands As TXCommands
            Get
                Return New TXCommands(_listCommands)
            End Get
        End Property

        Private Sub OnSectionsStarting(param As Object)
            Host.IsBusy = True
        End Sub

        Private Sub LoadSections(param As Object)
            ' The RSS page is fetched here too and stored on _rssTask.Result, so OnSectionsLoaded
            ' can show items without running the RSS task.
            Dim sectionModel = _getSectionList(_sectionKey)

            Dim model = _getRssList(_sectionKey, CUInt(DataPager.CurrentPage), CUInt(DataPager.PageSize))

            _sectionTask.Result = sectionModel
            _rssTask.Result = model
        End Sub

        Private Sub OnSectionsLoaded()
            DoAfter(_rssTask.Result)

            Dim sections = _sectionTask.Result

            ' The fixed first command takes the step's CommandType, while the section commands
            ' after it take their type from each section.
            Dim command = MakeAdCommand("Add new rss page", AddressOf LoadSection)
            command.Owner = Owner
            command.CType = CommandType
            _listCommands.Add(command)

            If sections.HasItems Then
                ' Commands follow SortOrder ascending; for example, sections with orders 3, 1, 2
                ' appear as 1, 2, 3.
                Dim sortedSections = From section In sections.Items Order By section.SortOrder Select section

                For Each section In sortedSections
                    Dim sectionCommand = MakeAdCommand(section.Name, AddressOf LoadSection)
                    sectionCommand.Owner = Owner
                    sectionCommand.CType = section.Type_
                    _listCommands.Add(sectionCommand)
                Next
            End If

            ' ListCommands wraps _listCommands in a new TXCommands on each read, so this
            ' notification makes bindings pick up the added commands.
            NotifyOfPropertyChange("ListCommands")

            Host.IsBusy = False
        End Sub

        Private Sub OnSectionsFailed()
            ' Only the section path reports an error through DoError; the RSS failure handler just
            ' clears the busy flag.
            DoError(Nothing)

            Host.IsBusy = False
        End Sub

        Private Sub OnRssStarting(param As Object)
            Host.IsBusy = True
        End Sub

        Private Sub LoadRss(param As Object)
            _rssTask.Result = _getRssList(_sectionKey, CUInt(DataPager.CurrentPage), CUInt(DataPager.PageSize))
        End Sub

        Private Sub OnRssLoaded()
            DoAfter(_rssTask.Result)

            Host.IsBusy = False
        End Sub

        Private Sub OnRssFailed()
            Host.IsBusy = False
        End Sub
    End Class
End Namespace
