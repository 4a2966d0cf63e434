Imports System.IO
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' Starts stubs/server.py once for the test run, on the port of the program's settings.json,
''' and opens StartModule.Core's session with it as the program does at start.
''' </summary>
Public Module TestServer
    Private ReadOnly Started As New Lazy(Of Boolean)(AddressOf Start)

    Public Sub EnsureStarted()
        Assert.True(Started.Value)
    End Sub

    Private Function Start() As Boolean
        Dim settings = JsonDocument.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "settings.json"))).RootElement
        Dim port = New Uri(settings.GetProperty("ServerUrl").GetString()).Port
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        Do Until File.Exists(Path.Combine(folder.FullName, "stubs", "server.py"))
            folder = folder.Parent
        Loop
        Dim server = Process.Start("python3", {Path.Combine(folder.FullName, "stubs", "server.py"), port.ToString()})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() server.Kill()
        Dim attempt = 0
        Do
            Try
                StartModule.Core.InitializeCore()
                Return True
            Catch ex As Exception When attempt < 50
                attempt += 1
                Thread.Sleep(100)
            End Try
        Loop
    End Function
End Module

''' <summary>A host of the tests' own: it records where steps navigate and loads the step there.</summary>
Public Class TestHost
    Implements IStepHost

    Public ReadOnly Navigations As New List(Of (Name As String, Param As Object))

    Public Property IsBusy As Boolean Implements IStepHost.IsBusy
    Public Property IsAuthenticated As Boolean Implements IStepHost.IsAuthenticated
    Public ReadOnly Property Steps As IList(Of StepItem) = New List(Of StepItem) Implements IStepHost.Steps

    Public Sub Navigate(stepName As String, param As Object) Implements IStepHost.Navigate
        Navigations.Add((stepName, param))
        Steps.FirstOrDefault(Function(s) s.Name = stepName)?.Load(param)
    End Sub
End Class
