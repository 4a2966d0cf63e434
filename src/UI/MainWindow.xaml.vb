Imports Microsoft.Win32
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Imports Normelia.A2.Workspace
Imports Normelia.A2.WpfUIControls
Imports System.Windows.Controls.Primitives
Imports Normelia.A2.Foom.Models
Imports Normelia.A2.Foom.Models.TAF
Imports Normelia.A2.Foom.Models.TAF.Flight
Imports Normelia.A2.Foom.Models.TAF.Air
Imports Normelia.A2.Foom.Models.TAF.Hotel
Imports Normelia.A2.Foom.Models.TAF.Spot
Imports System.Text
Imports System.Windows.Threading

Namespace UI

    Public Class MainWindow
        Inherits System.Windows.Window
        Implements Global.System.ComponentModel.INotifyPropertyChanged

#Region "Fields"
        Private app As Application = Application.GetInstance
        Private WithEvents _core As DesktopCore
        Dim _LoadSubsAction As System.Action = AddressOf RunLoadSubs
        Dim _loadTasks As System.Action() = {Sub() Me.GetWorkspace.PreloadModule("Flight"),
                                            Sub()
                                            End Sub}
        Dim _airRoutes As TafAirRoute()
#End Region

#Region "Constructor"
        Public Sub New()

            ' 此调用是设计器所必需的。
            InitializeComponent()

            ' 在 InitializeComponent() 调用之后添加任何初始化。

        End Sub
#End Region


#Region "Methods"

        ''' <summary>
        ''' The null check lets the window close cleanly when no core was ever obtained; otherwise
        ''' the core is disposed together with the main window.
        ''' </summary>
        Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
            If Me.GetCore IsNot Nothing Then
                Me.GetCore.Dispose()
            End If
        End Sub

        ''' <summary>
        ''' The start module is loaded before UpdateTitle so that the core values the title reads
        ''' are already set. LoadSubs then runs on a thread-pool thread, and the continuation runs
        ''' however that task ends, faulted or not.
        ''' </summary>
        Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            Me.LoadStartModule(StartModule.Core)
            Me.UpdateTitle()
            ' The continuation does not run on the UI thread, which is why
            ' _loadApplicationConfiguration posts its work to the dispatcher.
            System.Threading.Tasks.Task.Run(_LoadSubsAction).ContinueWith(Sub(t) _loadApplicationConfiguration())

        End Sub

        Private Sub RunLoadSubs()
            Me.LoadSubs()
        End Sub

        ''' <summary>
        ''' Only index 0 of _loadTasks is queued, so only the Flight preload runs. BeginInvoke
        ''' returns at once, and the preload then runs later on the window's UI thread.
        ''' </summary>
        Private Sub _loadApplicationConfiguration()
            Me.Dispatcher.BeginInvoke(_loadTasks(0))
        End Sub

        ''' <summary>
        ''' Builds the title from the optional expiry, the optional location and a trial suffix.
        ''' With all three present the title reads "E    L    TRIALdd/MM/yyyy ". With only a
        ''' location there is no leading gap, yet the trial part always starts with four spaces.
        ''' </summary>
        Public Sub UpdateTitle()
            Dim str As New StringBuilder(100)
            If Not IsNothing(Me.GetCore.user_subscription_expired_at) Then
                str.Append(Me.GetCore.user_subscription_expired_at)
            End If

            If Not IsNothing(Me.GetCore.user_location_name) Then
                If Not IsNothing(GetCore.user_subscription_expired_at) Then
                    str.Append("    ")
                End If

                str.Append(Me.GetCore.user_location_name)
            End If

            If GetCore().IsTrial Then
                str.Append("    ")
                str.Append("TRIAL")
                ' "TRIAL" and the check-in date are appended with no space between them, and a
                ' trailing space follows the date.
                str.Append(Me.GetCore.locale.CheckinDate.ToString("dd/MM/yyyy"))
                str.Append(" ")
            End If

            ' Passing a String argument binds to the private UpdateTitle(String) overload. That
            ' overload posts again, so Title changes two dispatcher hops later.
            Me.Dispatcher.BeginInvoke(Sub(value As String) Me.UpdateTitle(value), New Object() {str.ToString})


        End Sub

        Private Sub CloseWindow(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub
#End Region


#Region "Properties"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Sets Title through BeginInvoke, so it can be called from any thread without touching the
        ''' window off its UI thread.
        ''' </summary>
        Private Sub UpdateTitle(ByVal text As String)
            Me.Dispatcher.BeginInvoke(Sub() Me.Title = text)
        End Sub
#End Region

        ''' <summary>
        ''' DragMove moves this window while the left button stays down.
        ''' </summary>
        Private Sub MainWindow_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
            Me.DragMove()
        End Sub

        Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
            Me.Close()
        End Sub

        Private Sub btnMini_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnMini.Click
            Me.WindowState = System.Windows.WindowState.Minimized
        End Sub

#Region "Commands"

        ''' <summary>
        ''' Each command's ExecuteAction opens a workspace module by name. Flight and Hotel also
        ''' pass this window to OpenModule, and only SettingCommand sets a CanExecuteFunc.
        ''' </summary>
        Public Property WatchCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("Watch")}
        Public Property FlightCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("Flight", Me)}
        Public Property HotelCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("Hotel", Me)}
        Public Property PromotionCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("Promotion")}
        Public Property TpiCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("Tpi")}
        Public Property YellowPageCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("YellowPage")}
        Public Property SettingCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetWorkspace.OpenModule("Setting"),
                                                                          .CanExecuteFunc = Function() True}
        Public Property GotoVelravelCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetCore.NavigateTo("http://temp.example")}
        Public Property WeiBoCommand As TXCommand = New TXCommand With {.ExecuteAction = Sub() Me.GetCore.NavigateTo("http://weibo.example")}


#End Region

    End Class

    ''' <summary>
    ''' Runs the worker-configuration load behind a splash screen and reports the result through
    ''' DialogResult. Setting DialogResult requires that the window was opened with ShowDialog.
    ''' </summary>
    Public Class SplashWindow
        Inherits Window
        Implements Global.System.ComponentModel.INotifyPropertyChanged

        Private _task As TXTask(Of Object, Boolean)
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New()
            InitializeComponent()
            ' The last delegate reads _task.Result, shows a message only on success, copies the
            ' result into DialogResult and closes the splash.
            _task = New TXTask(Of Object, Boolean)(Sub() Me.SetMessage("Preparing..."),
                                                   AddressOf _loadTaskAction,
                                                   Sub()
                                                       If _task.Result Then
                                                           Me.SetMessage("Load the application...")
                                                       End If
                                                       Me.DialogResult = _task.Result
                                                       Me.Close()
                                                   End Sub)
            _task.IsReportProgress = True
            _task.IsSupportCancelling = True
            ' Progress and completion callbacks are tied to this window's dispatcher.
            _task.UISyncContext = Me.Dispatcher
        End Sub

        ''' <summary>
        ''' The task starts only after Loaded, when the window and its Message binding already
        ''' exist.
        ''' </summary>
        Private Sub SplashWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            Me._task.StartAsync()
        End Sub

        ''' <summary>
        ''' A package is downloaded only when the local config fails to load and a Core service
        ''' exists. configLoadedSuccess is never reassigned, so it stays False even after a download
        ''' succeeds.
        ''' </summary>
        Public Sub _loadTaskAction()
            Dim configLoadedSuccess As Boolean = GetApp().LoadWkrConfig
            If configLoadedSuccess = False Then
                If GetCore.HasService(StartModule.Core) Then
                    Try
                        Me.SetMessage("Pulling the newest version...")
                        Dim service As DesktopService = GetCore.GetService(StartModule.Core)
                        Dim info As AppFileInfo = service.GetFileInfo(service.CurrentWkrInfo, service.serverSession)
                        Using memStream As New System.IO.MemoryStream
                            Dim BUFF_SIZE As Integer = 4096
                            Dim i As Integer = 0
                            ' Reads the file in 4096-byte chunks, with the last chunk taking
                            ' whatever remains. For a length of 10000 the counts are 4096, 4096
                            ' and 1808.
                            While i < info.length
                                Dim count As Integer
                                If (i + BUFF_SIZE) < info.length Then
                                    count = BUFF_SIZE
                                Else
                                    count = info.length - i
                                End If


                                Dim dataBuff As Byte() = service.GetApiFile(service.CurrentWkrInfo, service.serverSession, info.attributes, i, count)
                                ' The stream grows by the bytes actually returned, while i grows
                                ' by the requested count.
                                memStream.Write(dataBuff, 0, dataBuff.Length)
                                i += count

                                ' "/" here is floating division, so the message shows a raw
                                ' fraction such as 0.8192 after 8192 of 10000 bytes, not a
                                ' percentage.
                                Dim fp As Single = memStream.Position / info.length
                                Me.SetMessage(String.Format("Pulling the newest version...{0}", fp))
                                ' Stops as soon as the stream holds exactly info.length bytes.
                                If memStream.Position = info.length Then
                                    Exit While
                                End If

                            End While
                            Dim data As Byte() = memStream.ToArray
                            Dim md5 As String = service.GetMD5(data)
                            ' The digest comparison ignores case. On a mismatch nothing is written
                            ' and no message is shown.
                            If String.Compare(service.GetFileMD5(info.attributes), md5, True) = 0 Then
                                ' The path is a plain concatenation, so WkrPath must end with a
                                ' directory separator for the zip to land inside it.
                                Dim path As String = String.Format("{0}{1}.zip", service.WkrPath, info.attributes.PackageId)
                                If IsInsideFolder(service.WkrPath, path) Then
                                    Using stream As System.IO.FileStream = New System.IO.FileStream(path, System.IO.FileMode.Create, IO.FileAccess.ReadWrite)
                                        stream.Write(data, 0, data.Length)
                                        stream.Close()
                                    End Using

                                    Me.SetMessage("Loading new worker configs...")
                                    ' The setup percent is set to 10 before the new package path
                                    ' is registered through SetWkrLatestInfo.
                                    service.SetInfoPackageSetupPercent(10)
                                    service.SetWkrLatestInfo(path)
                                End If
                            End If
                        End Using
                    Catch ex As Exception
                        ' Any failure during download or writing shows the full exception text and
                        ' then calls GoWk.
                        MsgBox(ex.ToString)
                        Core.GetApp.GoWk()
                    End Try
                Else
                    ' Shown when no Core service is registered.
                    Me.SetMessage("Check the newest version...aksdjlaskjdlkas")
                End If

            End If
            ' Runs whether or not a download happened, and carries the result of the original
            ' config load.
            Me._task.ReportProgress(configLoadedSuccess)
        End Sub

        ''' <summary>
        ''' Appending "_" makes GetDirectoryName return basePath itself when it ends with a
        ''' separator. "C:\w\" gives "C:\w", "C:\w\p.zip" matches it, and "C:\w\..\p.zip" resolves
        ''' to "C:\" and is rejected. Files in subfolders are rejected too.
        ''' </summary>
        Private Shared Function IsInsideFolder(ByVal basePath As String, ByVal path As String) As Boolean
            Dim baseDir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(basePath & "_"))
            Dim fileDir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path))
            Return String.Equals(baseDir, fileDir, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Writes the backing field and raises the notification, because the Message setter raises
        ''' nothing.
        ''' </summary>
        Private Sub SetMessage(ByVal value As String)
            _message = value
            RaisePropertyChanged("Message")
        End Sub

        Private _message As String
        ''' <summary>
        ''' Assigning through this setter does not notify bindings; SetMessage is the notifying
        ''' path.
        ''' </summary>
        Public Property Message As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property

        ''' <summary>
        ''' Raises PropertyChanged directly on the UI thread. From _loadTaskAction's thread it posts
        ''' the raise to the dispatcher, so handlers always run on the window's thread.
        ''' </summary>
        Private Sub RaisePropertyChanged(ByVal param As String)
            If System.Threading.Thread.CurrentThread Is Me.Dispatcher.Thread Then
                RaiseEvent PropertyChanged(Me, A2.Workspace.PropertyChangedCachedEventArgs.Create(param))
            Else
                Dim act As Action(Of String) = Sub(ByVal p As String)
                                                   RaiseEvent PropertyChanged(Me, A2.Workspace.PropertyChangedCachedEventArgs.Create(p))
                                               End Sub

                Me.Dispatcher.BeginInvoke(act, New Object() {param})
            End If
        End Sub


        ''' <summary>
        ''' DragMove lets this window be moved by dragging anywhere while the left button is held.
        ''' </summary>
        Private Sub SplashWindow_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
            Me.DragMove()
        End Sub

        Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
            Me.Close()
        End Sub
    End Class

End Namespace
