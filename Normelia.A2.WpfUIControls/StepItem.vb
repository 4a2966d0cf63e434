Imports System.ComponentModel

''' <summary>
''' What a step sees of the control that holds it.
''' </summary>
Public Interface IStepHost
    Property IsBusy As Boolean
    ''' <summary>Set by the workspace: True for a signed-in user.</summary>
    Property IsAuthenticated As Boolean
    ReadOnly Property Steps As IList(Of StepItem)
    ''' <summary>Shows the step of that name and loads it with param.</summary>
    Sub Navigate(stepName As String, param As Object)
End Interface

Public MustInherit Class StepItem
    Implements INotifyPropertyChanged

    Protected _model As Object

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public MustOverride Sub Load(model As Object)

    Public Property StepModel As Object
        Get
            Return _model
        End Get
        Set(value As Object)
            _model = value
            OnPropertyChanged("StepModel")
        End Set
    End Property

    ''' <summary>What the next step of the module is loaded with.</summary>
    Public Overridable ReadOnly Property Model As Object
        Get
            Return StepModel
        End Get
    End Property

    Public Property Name As String
    Public Property Host As IStepHost
    Public Property Owner As Object
    ''' <summary>The model this step was last loaded with by its workspace.</summary>
    Public Property ParentModel As Object

    Public Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Sub NotifyOfPropertyChange(name As String)
        OnPropertyChanged(name)
    End Sub

    ''' <summary>The step is its own model unless a step says otherwise.</summary>
    Public Overridable Function CreateModel() As Object
        Return Me
    End Function
End Class

''' <summary>
''' A step that shows a list of items, a page at a time, with list commands.
''' </summary>
Public MustInherit Class TXListStepItem
    Inherits StepItem

    Protected _listCommands As New TXCommands()
    Protected _modelList As Object
    Protected _itemsSource As IEnumerable

    Public Sub New()
        DataPager = New TXDataPager(AddressOf OnDataPageAction)
    End Sub

    Public Overridable ReadOnly Property ListCommands As TXCommands
        Get
            Return _listCommands
        End Get
    End Property

    Public Property CommandType As String
    Public ReadOnly Property DataPager As TXDataPager
    Public Property HasError As Boolean

    Public ReadOnly Property ItemsSource As IEnumerable
        Get
            Return _itemsSource
        End Get
    End Property

    Public ReadOnly Property ItemsCount As Integer
        Get
            Return If(_itemsSource Is Nothing, 0, _itemsSource.Cast(Of Object).Count())
        End Get
    End Property

    Public ReadOnly Property HasItems As Boolean
        Get
            Return ItemsCount > 0
        End Get
    End Property

    Protected Overridable Sub OnDataPageAction(commandArg As TXDataPager.ActionCommand)
    End Sub

    Protected Overridable Function ConvertItemsSource() As IEnumerable
        Return TryCast(_modelList, IEnumerable)
    End Function

    ''' <summary>Keeps the loaded model and rebuilds the items from it.</summary>
    Protected Sub DoAfter(model As Object)
        _modelList = model
        _itemsSource = ConvertItemsSource()
        HasError = False
        NotifyOfPropertyChange("HasError")
        NotifyOfPropertyChange("ItemsSource")
        NotifyOfPropertyChange("HasItems")
        NotifyOfPropertyChange("ItemsCount")
    End Sub

    Protected Sub DoError(ex As Exception)
        HasError = True
        NotifyOfPropertyChange("HasError")
    End Sub

    ''' <summary>A command that calls action with its own name.</summary>
    Protected Function MakeAdCommand(name As String, action As Action(Of String)) As TXCommand
        Return New TXCommand(name, Sub(p) action(name))
    End Function

    Protected Sub DoActionWithAuthenticate(action As Action)
        If Host.IsAuthenticated Then action()
    End Sub

    Protected Sub DoWhatWhere(action As Action(Of String), text As String)
        action(text)
    End Sub

    Protected Sub DoMapSearch(Of T)(action As Action(Of T), param As T)
        action(param)
    End Sub
End Class

''' <summary>
''' The page a list step shows; its commands hand the page to go to on to the step.
''' </summary>
Public Class TXDataPager
    Private ReadOnly _pageAction As Action(Of ActionCommand)

    Public Sub New(pageAction As Action(Of ActionCommand))
        _pageAction = pageAction
        PreviousCommand = New TXCommand("Previous", Sub(p) RaisePage(CurrentPage - 1), Function(p) CurrentPage > 0)
        NextCommand = New TXCommand("Next", Sub(p) RaisePage(CurrentPage + 1))
    End Sub

    Public Property CurrentPage As Integer
    Public Property PageSize As Integer = 20
    Public ReadOnly Property PreviousCommand As TXCommand
    Public ReadOnly Property NextCommand As TXCommand

    Private Sub RaisePage(pageIndex As Integer)
        _pageAction(New ActionCommand With {.PageIndex = pageIndex})
    End Sub

    Public Class ActionCommand
        Public Property PageIndex As Integer
    End Class
End Class
