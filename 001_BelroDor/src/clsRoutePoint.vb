''' <summary>
''' Serializable point with X and Y coordinates and a DestLock integer.
''' </summary>
<Serializable()> _
Public Class clsRoutePoint
    Public XCoord As Integer
    Public YCoord As Integer
    Public DestLock As Integer
End Class
