''' <summary>
''' Holds a latitude and longitude pair, both kept as strings.
''' </summary>
Public Class EdofCoordinates
    Public Property Latitude As String
    Public Property Longitude As String
End Class
