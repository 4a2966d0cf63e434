Namespace UI
    Partial Public Class SplashWindow
        ''' <summary>Runs action with params and callback; Main hands the splash over this way.</summary>
        Public Shared Sub StartSplash(action As Action(Of String(), Action), params As String(), callback As Action)
            action(params, callback)
        End Sub
    End Class
End Namespace
