Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Holds the workspace's steps, one tab a step, and shows the current one; the view of a step
''' is the DataTemplate for its type.
''' </summary>
Public Class StepControl
    Inherits TabControl
    Implements IStepHost

    Public Shared ReadOnly IsBusyProperty As DependencyProperty = DependencyProperty.Register("IsBusy", GetType(Boolean), GetType(StepControl))

    Public Sub New()
        ItemsSource = Steps
        DisplayMemberPath = "Name"
    End Sub

    Public ReadOnly Property Steps As IList(Of StepItem) = New ObservableCollection(Of StepItem) Implements IStepHost.Steps

    Public Property IsBusy As Boolean Implements IStepHost.IsBusy
        Get
            Return CBool(GetValue(IsBusyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsBusyProperty, value)
        End Set
    End Property

    Public Property IsAuthenticated As Boolean Implements IStepHost.IsAuthenticated

    Public Sub Navigate(stepName As String, param As Object) Implements IStepHost.Navigate
        Dim item = Steps.First(Function(s) s.Name = stepName)
        SelectedItem = item
        item.Load(param)
    End Sub
End Class
