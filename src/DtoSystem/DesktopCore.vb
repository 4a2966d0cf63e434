Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text.Json
Imports Normelia.A2.Foom.Models
Imports Normelia.A2.Foom.ViewModels

Namespace Global.Normelia.A2.DtoSystem
    ''' <summary>
    ''' The program's core: its settings, the service of its server and the signed-in user.
    ''' </summary>
    Public Class DesktopCore
        Private _service As DesktopService
        Private ReadOnly _types As New ConcurrentDictionary(Of String, Object)

        Public Sub New()
            _GetApp = New DesktopApp(Me)
        End Sub

        Public ReadOnly Property GetApp As DesktopApp
        Public ReadOnly Property WatchInventory As WatchInventory
        Public ReadOnly Property user_subscription_expired_at As Date?
        Public ReadOnly Property user_location_name As String
        Public ReadOnly Property IsTrial As Boolean
        Public ReadOnly Property locale As LocaleInfo

        ''' <summary>
        ''' Reads settings.json beside the program, creates the service for its server and opens
        ''' the session; throws when any of it fails.
        ''' </summary>
        Public Sub InitializeCore()
            Dim settings = JsonDocument.Parse(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "settings.json"))).RootElement
            Dim service As New DesktopService(settings.GetProperty("ServerUrl").GetString(),
                                              Path.Combine(AppContext.BaseDirectory, settings.GetProperty("WorkerFolder").GetString()))
            service.OpenSession()
            _service = service
            _WatchInventory = New WatchInventory(service)
            _user_subscription_expired_at = service.serverSession.user_subscription_expired_at
            _user_location_name = service.serverSession.user_location_name
            _IsTrial = service.serverSession.IsTrial
            _locale = service.serverSession.locale
        End Sub

        Public Function HasService(core As DesktopCore) As Boolean
            Return core._service IsNot Nothing
        End Function

        Public Function GetService(core As DesktopCore) As DesktopService
            Return core._service
        End Function

        ''' <summary>Opens the address in the system's browser.</summary>
        Public Sub NavigateTo(url As String)
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        End Sub

        ''' <summary>One T per name, made on first use.</summary>
        Public Function ResolveType(Of T As New)(name As String) As T
            Return DirectCast(_types.GetOrAdd(name, Function(key) New T()), T)
        End Function

        Public Function CreateWatchViewModel(model As RouteSearchWatch, parent As Object) As WatchViewModel
            Return New WatchViewModel(model)
        End Function

        Public Sub Dispose()
            _service?.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The program's worker package: whether it is set up, and going back to the last whole one.
    ''' </summary>
    Public Class DesktopApp
        Private ReadOnly _core As DesktopCore

        Public Sub New(core As DesktopCore)
            _core = core
        End Sub

        ''' <summary>
        ''' True once the package that SetWkrLatestInfo recorded lies in WkrPath and the
        ''' config.json inside it reads.
        ''' </summary>
        Public Function LoadWkrConfig() As Boolean
            Dim service = _core.GetService(_core)
            Dim info = service?.CurrentWkrInfo
            If info Is Nothing OrElse info.SetupPercent < 100 OrElse info.Path Is Nothing OrElse
               Not info.Path.StartsWith(service.WkrPath) OrElse Not File.Exists(info.Path) Then Return False
            Try
                Using zip = Compression.ZipFile.OpenRead(info.Path)
                    Dim entry = zip.GetEntry("config.json")
                    If entry Is Nothing Then Return False
                    Using config = entry.Open()
                        JsonDocument.Parse(config).Dispose()
                    End Using
                End Using
                Return True
            Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sets the worker info back to the last package set up whole, or to none.
        ''' </summary>
        Public Sub GoWk()
            Dim service = _core.GetService(_core)
            service.CurrentWkrInfo = service.LastWholeWkrInfo()
        End Sub
    End Class

    Public Class WatchInventory
        Private ReadOnly _service As DesktopService

        Public Sub New(service As DesktopService)
            _service = service
        End Sub

        Public Function GetQuery() As RouteSearchWatch()
            Return _service.GetJson(Of RouteSearchWatch())("watches")
        End Function

        Public Function GetQueryByCity(cityId As String) As RouteSearchWatch()
            Return _service.GetJson(Of RouteSearchWatch())("watches", "city", cityId)
        End Function
    End Class
End Namespace
