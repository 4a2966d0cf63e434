Imports System.Windows.Input

''' <summary>
''' A named command that runs an action; with no CanExecuteFunc it can always run.
''' </summary>
Public Class TXCommand
    Implements ICommand

    ''' <summary>
    ''' Leaves every property unset, so the command does nothing until ExecuteAction is assigned,
    ''' and it can run until CanExecuteFunc is assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' When canExecute is left out, CanExecuteFunc stays Nothing and CanExecute returns True for
    ''' any parameter.
    ''' </summary>
    Public Sub New(name As String, execute As Action(Of Object), Optional canExecute As Func(Of Object, Boolean) = Nothing)
        Me.Name = name
        ExecuteAction = execute
        CanExecuteFunc = canExecute
    End Sub

    Public Property Name As String
    Public Property ExecuteAction As Action(Of Object)
    Public Property CanExecuteFunc As Func(Of Object, Boolean)
    Public Property Owner As Object
    Public Property [CType] As String

    ''' <summary>
    ''' Handlers are attached to CommandManager.RequerySuggested rather than kept here, so WPF asks
    ''' CanExecute again on its own triggers or after CommandManager.InvalidateRequerySuggested; the
    ''' empty RaiseEvent block means the command cannot signal a change itself.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' OrElse stops the Nothing function from being called.
        Return CanExecuteFunc Is Nothing OrElse CanExecuteFunc(parameter)
    End Function

    Public Overridable Sub Execute(parameter As Object) Implements ICommand.Execute
        ' With no ExecuteAction, executing does nothing; TXTaskCommand passes Nothing here and
        ' overrides Execute instead.
        ExecuteAction?.Invoke(parameter)
    End Sub
End Class

Public Class TXCommands
    Inherits List(Of TXCommand)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The given commands are copied into the new list in their order.
    ''' </summary>
    Public Sub New(commands As IEnumerable(Of TXCommand))
        MyBase.New(commands)
    End Sub
End Class

''' <summary>
''' A command whose work runs through a TXTask: on a background thread once the task has a
''' UISyncContext, else on the calling thread.
''' </summary>
Public Class TXTaskCommand
    Inherits TXCommand

    Public Sub New(name As String, work As Action(Of Object), Optional completed As Action = Nothing, Optional failed As Action(Of Exception) = Nothing)
        ' No execute action and no CanExecuteFunc, so the command can run at any time and Execute
        ' below does the work.
        MyBase.New(name, Nothing)
        Task = New TXTask(Of Object, Object)(Nothing, work, completed, failed)
    End Sub

    Public ReadOnly Property Task As TXTask(Of Object, Object)

    Public Overrides Sub Execute(parameter As Object)
        ' Start runs the work synchronously on the calling thread until Task.UISyncContext is set.
        ' After that it runs the work on a background thread and posts completed or failed back to
        ' that dispatcher.
        Task.Start(parameter)
    End Sub
End Class
