''' <summary>
''' Holds the current flight as one clsFlight; its text fields start empty and isLoaded False until
''' they are filled.
''' </summary>
Public Class clsACARS

    Public currentFlight As New clsFlight

    Public Class clsFlight
        Public Origin As String = ""
        Public Destination As String = ""
        Public FlightNumber As String = ""
        Public TailNumber As String = ""
        Public Route As String = ""
        Public isLoaded As Boolean
    End Class

End Class
