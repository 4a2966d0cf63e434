Imports Normelia.A2.Foom.UI.Hotel
Imports Normelia.A2.Workspace

Public Class StepWorkspaceTests
    ''' <summary>
    ''' A step that records each model it is loaded with and gives itself a new model on every Load,
    ''' so the model it passes on can be told apart from the one it got.
    ''' </summary>
    Private Class RecordingStep
        Inherits StepItem

        Public ReadOnly Loads As New List(Of Object)

        Public Overrides Sub Load(model As Object)
            Loads.Add(model)
            StepModel = New Object()
        End Sub
    End Class

    <Fact>
    Public Sub OpenModuleShowsTheFirstStepAndLoadsEachNextWithTheModelBefore()
        Dim host As New TestHost()
        Dim workspace As New StepWorkspace(New DesktopCore(), host)
        Dim first As New RecordingStep With {.Name = "First"}, second As New RecordingStep With {.Name = "Second"}
        ' The factories hand back these instances, so the test can inspect the steps the workspace
        ' creates.
        workspace.Register("Module", Function() first, Function() second)
        Dim model As New Object()

        workspace.OpenModule("Module", model)

        ' Only the first step is navigated to; TestHost.Navigate also loads it with the model.
        Assert.Equal({"First"}, host.Navigations.Select(Function(n) n.Name))
        Assert.Same(model, first.Loads.Single())
        Assert.Same(first.Model, second.Loads.Single())
        ' Steps are added to the host in registration order.
        Assert.Equal(New StepItem() {first, second}, host.Steps)
    End Sub

    <Fact>
    Public Sub TheProgramsModulesPreloadWithoutShowingAndOnlyRegisteredNamesOpen()
        Dim host As New TestHost()
        Dim workspace As New StepWorkspace(New DesktopCore(), host)
        workspace.RegisterModules()

        ' Preloading creates the step and loads it with Nothing, which sets the hotel home page
        ' without any navigation.
        workspace.PreloadModule("Hotel")
        Dim hotel = Assert.IsType(Of HotelSearchStep)(host.Steps.Single())
        Assert.Equal(PName.HotelHomeUrl, hotel.Url)
        Assert.Empty(host.Navigations)

        ' A name that was never registered opens nothing.
        workspace.OpenModule("Tpi")
        workspace.OpenModule("Hotel", Me)
        Assert.Equal({("Hotel", CObj(Me))}, host.Navigations)
        Assert.Same(Me, hotel.ParentModel)
        ' Opening a preloaded module reuses its steps, so the host still holds a single step.
        Assert.Single(host.Steps)
    End Sub
End Class
