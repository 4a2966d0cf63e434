Imports System.ComponentModel

Namespace UI.Flight
    Partial Public Class FlightSearchStep
        Partial Friend Class SearchStepContext
            ''' <summary>Raises the view model's change again on the Owner step.</summary>
            Public Sub OnViewModelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
                Owner.OnPropertyChanged(e.PropertyName)
            End Sub
        End Class
    End Class
End Namespace
