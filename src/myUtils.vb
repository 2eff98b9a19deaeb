Namespace myUtils

    Public Class GeoUtils

        Public Structure Coordinates
            Public lat As Double
            Public lon As Double
        End Structure

        Public Enum DistanceUnit
            NM
        End Enum

        ''' <summary>
        ''' The airport's coordinates from airports.csv (ICAO,latitude,longitude); an unknown code throws.
        ''' </summary>
        Public Shared Function getCoordinates(ByVal icao As String) As Coordinates
            For Each line In IO.File.ReadLines(IO.Path.Combine(AppContext.BaseDirectory, "airports.csv"))
                Dim f = line.Split(","c)
                If f(0) = icao Then Return New Coordinates With {.lat = Val(f(1)), .lon = Val(f(2))}
            Next
            Throw New KeyNotFoundException("Unknown airport: " & icao)
        End Function

        ''' <summary>
        ''' Great-circle (haversine) distance between two points in degrees; NM is the only unit.
        ''' </summary>
        Public Shared Function distance(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double, ByVal unit As DistanceUnit) As Double
            Const earthRadiusNM As Double = 3440.065
            Dim rad = Math.PI / 180
            Dim a = Math.Sin((lat2 - lat1) * rad / 2) ^ 2 + Math.Cos(lat1 * rad) * Math.Cos(lat2 * rad) * Math.Sin((lon2 - lon1) * rad / 2) ^ 2
            Return 2 * earthRadiusNM * Math.Asin(Math.Sqrt(a))
        End Function

    End Class

    Public Class TimeUtils

        ''' <summary>
        ''' The duration in minutes as d.hh:mm:ss
        ''' </summary>
        Public Shared Function dhms(ByVal minutes As Integer) As String
            Return TimeSpan.FromMinutes(minutes).ToString("d\.hh\:mm\:ss")
        End Function

    End Class

End Namespace
