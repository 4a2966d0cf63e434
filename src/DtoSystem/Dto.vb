Namespace Global.Normelia.A2.DtoSystem
    ''' <summary>The server's answer to opening a session.</summary>
    Public Class ServerSession
        Public Property Id As String
        Public Property user_subscription_expired_at As Date?
        Public Property user_location_name As String
        Public Property IsTrial As Boolean
        Public Property locale As LocaleInfo
    End Class

    Public Class LocaleInfo
        Public Property CheckinDate As Date
    End Class

    Public Class AppFileInfo
        Public Property length As Integer
        Public Property attributes As AppFileAttributes
    End Class

    Public Class AppFileAttributes
        Public Property PackageId As String
        Public Property MD5 As String
    End Class

    ''' <summary>The worker package in use: its file, and how far it is set up (100: whole).</summary>
    Public Class WkrInfo
        Public Property Path As String
        Public Property SetupPercent As Integer
    End Class

    Public Class AppUpdateHelper
        ''' <summary>What Main hands to the splash: it goes on to [next].</summary>
        Public Shared Sub AppStartup(params As String(), [next] As Action)
            [next]()
        End Sub
    End Class

    Public Module ExceptionExtensions
        ''' <summary>The message of the innermost exception.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ToLatestMessage(ex As Exception) As String
            Return ex.GetBaseException().Message
        End Function
    End Module
End Namespace
