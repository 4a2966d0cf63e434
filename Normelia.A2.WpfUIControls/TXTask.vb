Imports System.Runtime.ExceptionServices
Imports System.Windows.Threading

''' <summary>
''' Runs starting, then the work, then completed, or failed when the work throws (with no failed
''' callback the exception is thrown again where completed would run).
''' </summary>
Public Class TXTask(Of TParam, TResult)
    Private ReadOnly _starting As Action(Of TParam)
    Private ReadOnly _work As Action(Of TParam)
    Private ReadOnly _completed As Action
    Private ReadOnly _failed As Action(Of Exception)

    Public Sub New(starting As Action(Of TParam), work As Action(Of TParam), completed As Action)
        Me.New(starting, work, completed, Nothing)
    End Sub

    Public Sub New(starting As Action(Of TParam), work As Action(Of TParam), completed As Action, failed As Action(Of Exception))
        _starting = starting
        _work = work
        _completed = completed
        _failed = failed
    End Sub

    Public Property Owner As Object
    Public Property Result As TResult
    Public Property IsReportProgress As Boolean
    Public Property IsSupportCancelling As Boolean
    Private _uiSyncContext As Object

    ''' <summary>Kept as an Object, so that code which runs no task through it needs no WPF.</summary>
    Public Property UISyncContext As Dispatcher
        Get
            Return DirectCast(_uiSyncContext, Dispatcher)
        End Get
        Set(value As Dispatcher)
            _uiSyncContext = value
        End Set
    End Property

    Public Sub Execute(Optional param As TParam = Nothing)
        _starting?.Invoke(param)
        Finish(Work(param))
    End Sub

    ''' <summary>
    ''' The work runs on a background thread; completed or failed run through UISyncContext.
    ''' </summary>
    Public Sub StartAsync(Optional param As TParam = Nothing)
        _starting?.Invoke(param)
        Threading.Tasks.Task.Run(Sub()
                                     Dim err = Work(param)
                                     If UISyncContext Is Nothing Then
                                         Finish(err)
                                     Else
                                         UISyncContext.BeginInvoke(New Action(Sub() Finish(err)))
                                     End If
                                 End Sub)
    End Sub

    ''' <summary>StartAsync once there is a UISyncContext to come back to, else Execute.</summary>
    Public Sub Start(Optional param As TParam = Nothing)
        If _uiSyncContext Is Nothing Then
            Execute(param)
        Else
            StartAsync(param)
        End If
    End Sub

    Public Sub ReportProgress(value As TResult)
        Result = value
    End Sub

    Private Function Work(param As TParam) As Exception
        Try
            _work?.Invoke(param)
            Return Nothing
        Catch ex As Exception
            Return ex
        End Try
    End Function

    Private Sub Finish(err As Exception)
        If err Is Nothing Then
            _completed?.Invoke()
        ElseIf _failed IsNot Nothing Then
            _failed(err)
        Else
            ExceptionDispatchInfo.Throw(err)
        End If
    End Sub
End Class
