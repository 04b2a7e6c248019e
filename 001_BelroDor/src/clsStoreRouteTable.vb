' Holds a serializable list of routes, each with a source, a destination and a lock status.
Imports System.Xml.Serialization

<Serializable()> _
Public Class clsStoreRouteTable
    <Serializable()> _
    Public Structure RoutePoint
        Public Source As Integer
        Public Destination As Integer
        Public LockStat As Integer
    End Structure

    Public arrRoutes() As RoutePoint
End Class
