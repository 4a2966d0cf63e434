Namespace Models
    ''' <summary>A saved route search: the route text, its language and date, and its city.</summary>
    Public Class RouteSearchWatch
        Public Property CityId As String
        Public Property Text As String
        Public Property Language As String
        Public Property [Date] As Date
    End Class

    Public Class RssList
        Public Property Items As List(Of RssModel)
    End Class

    Public Class RssModel
        Public Property Title As String
        Public Property Link As String
    End Class

    Public Class SectionList
        Public Property HasItems As Boolean
        Public Property Items As List(Of SectionModel)
    End Class

    Public Class SectionModel
        Public Property Name As String
        Public Property SortOrder As Integer
        Public Property Type_ As String
    End Class

    ''' <summary>The flights of a route on one date, and the dates the route has flights on.</summary>
    Public Class FlightList
        Public Property Dates As List(Of Date)
        Public Property Flights As List(Of FlightModel)
    End Class

    Public Class FlightModel
        Public Property FlightNo As String
        Public Property Departure As Date
        Public Property Price As Decimal
    End Class
End Namespace

Namespace Models.TAF.Air
    Public Class TafAirRoute
    End Class
End Namespace
