Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports Normelia.A2.Foom
Imports Normelia.A2.Foom.UI
Imports Normelia.A2.Foom.UI.Flight
Imports Normelia.A2.Foom.UI.Hotel
Imports Normelia.A2.Foom.UI.Watch
Imports Normelia.A2.Foom.UI.YellowPage
Imports Normelia.A2.WpfUIControls

Namespace Global.Normelia.A2.Workspace
    Public Module WorkspaceExtensions
        Private ReadOnly _workspaces As New ConditionalWeakTable(Of Window, StepWorkspace)

        ''' <summary>The program's one core.</summary>
        <Extension>
        Public Function GetCore(window As Window) As DesktopCore
            Return StartModule.Core
        End Function

        <Extension>
        Public Function GetApp(window As Window) As DesktopApp
            Return window.GetCore().GetApp
        End Function

        <Extension>
        Public Function GetWorkspace(window As Window) As StepWorkspace
            Dim workspace As StepWorkspace = Nothing
            _workspaces.TryGetValue(window, workspace)
            Return workspace
        End Function

        ''' <summary>Ties the window's StepContainer to a workspace for that core.</summary>
        <Extension>
        Public Sub LoadStartModule(window As MainWindow, core As DesktopCore)
            _workspaces.AddOrUpdate(window, New StepWorkspace(core, window.StepContainer))
        End Sub

        <Extension>
        Public Sub LoadSubs(window As Window)
            window.GetWorkspace().RegisterModules()
        End Sub
    End Module

    ''' <summary>
    ''' The modules of a window, each a list of steps that are created in the host on first use.
    ''' </summary>
    Public Class StepWorkspace
        Private ReadOnly _registry As New ConcurrentDictionary(Of String, Func(Of StepItem)())
        Private ReadOnly _modules As New Dictionary(Of String, StepItem())
        Private ReadOnly _host As IStepHost

        Public Sub New(core As DesktopCore, host As IStepHost)
            _host = host
            host.IsAuthenticated = core.HasService(core)
        End Sub

        Public Sub Register(name As String, ParamArray steps As Func(Of StepItem)())
            _registry(name) = steps
        End Sub

        ''' <summary>The modules that the main window's commands open.</summary>
        Public Sub RegisterModules()
            Register("Watch", Function() New WatchStep With {.Name = "Watch"})
            Register("Flight", Function() New FlightContainerStep With {.Name = "MapSearch"}, Function() New FlightSearchStep With {.Name = "FlightSearch"})
            Register("Hotel", Function() New HotelSearchStep With {.Name = "Hotel"})
            Register("YellowPage", Function() New YellowPageStep With {.Name = "YellowPage"})
            Register("Promotion", Function() New RssStep With {.Name = "Promotion"})
        End Sub

        ''' <summary>Creates the module's steps in the host and loads them, showing nothing.</summary>
        Public Sub PreloadModule(name As String)
            If CreateSteps(name) Then LoadSteps(_modules(name), Nothing)
        End Sub

        ''' <summary>
        ''' Shows the module's first step loaded with model; each later step is loaded with the
        ''' Model of the step before it. A name with no module opens nothing.
        ''' </summary>
        Public Sub OpenModule(name As String, Optional model As Object = Nothing)
            CreateSteps(name)
            Dim steps As StepItem() = Nothing
            If Not _modules.TryGetValue(name, steps) Then Return
            steps(0).ParentModel = model
            _host.Navigate(steps(0).Name, model)
            LoadSteps(steps.Skip(1), steps(0).Model)
        End Sub

        ''' <summary>True when the module's steps were created now.</summary>
        Private Function CreateSteps(name As String) As Boolean
            Dim factories As Func(Of StepItem)() = Nothing
            If _modules.ContainsKey(name) OrElse Not _registry.TryGetValue(name, factories) Then Return False
            Dim steps = factories.Select(Function(create) create()).ToArray()
            For Each item In steps
                item.Host = _host
                item.Owner = Me
                _host.Steps.Add(item)
            Next
            _modules(name) = steps
            Return True
        End Function

        Private Shared Sub LoadSteps(steps As IEnumerable(Of StepItem), model As Object)
            For Each item In steps
                item.ParentModel = model
                item.Load(model)
                model = item.Model
            Next
        End Sub
    End Class

    ''' <summary>One PropertyChangedEventArgs per property name.</summary>
    Public NotInheritable Class PropertyChangedCachedEventArgs
        Private Shared ReadOnly _cache As New ConcurrentDictionary(Of String, PropertyChangedEventArgs)

        Public Shared Function Create(name As String) As PropertyChangedEventArgs
            Return _cache.GetOrAdd(name, Function(key) New PropertyChangedEventArgs(key))
        End Function
    End Class
End Namespace
