''' <summary>
''' Starts the desktop program: Main initializes the shared core, then passes the startup delegate,
''' the arguments and a callback to the splash window. The callback shows a splash dialog and builds
''' and runs the Application only when that dialog returns True. GetInstance casts the current
''' application to this class.
''' </summary>
Public Class Application

    ''' <summary>The running Application.</summary>
    Public Shared Function GetInstance() As Application
        ' DirectCast throws InvalidCastException if the current application is of another type.
        Return DirectCast(Current, Application)
    End Function
End Class

Public Module StartModule

    Public Core As Global.Normelia.A2.DtoSystem.DesktopCore = New Global.Normelia.A2.DtoSystem.DesktopCore

    Private Action As Global.System.Action(Of String(), Global.System.Action) = AddressOf Global.Normelia.A2.DtoSystem.AppUpdateHelper.AppStartup

    ''' <summary>
    ''' WPF windows need a single-threaded apartment, so Main must run on an STA thread.
    ''' </summary>
    <STAThread()> _
    Public Sub Main(ByVal params() As String)
        Try
            Core.InitializeCore()

            Global.Normelia.A2.Foom.UI.SplashWindow.StartSplash(Action, params, Sub()
                                                                                 Dim s = New Global.Normelia.A2.Foom.UI.SplashWindow

                                                                                 ' A False or Nothing result skips startup, and the
                                                                                 ' callback returns without running the application.
                                                                                 If s.ShowDialog = True Then
                                                                                     Dim app As Application = New Application
                                                                                     app.InitializeComponent()
                                                                                     app.Run()
                                                                                 End If

                                                                                 Return

                                                                             End Sub)

        Catch ex As Exception
            ' Any exception from core setup, the splash or the application run is shown here in a
            ' critical message box, and then Main returns.
            MsgBox(ex.ToLatestMessage, MsgBoxStyle.Critical)
        End Try

    End Sub
End Module

Namespace UI.Flight
Public Class FlightResultOneWay

End Class

Public Class FlightResultRouteTrip

End Class

Public Class FlightSearch

End Class

Public Class FlightSearchContainer

End Class

Public Class FlightSearchLeft

End Class
End Namespace
