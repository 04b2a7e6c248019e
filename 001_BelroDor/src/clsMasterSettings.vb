''' <summary>
''' Serializable settings record: auto-reverse route flag, router control port and login.
''' </summary>
<Serializable()> _
Public Class clsMasterSettings
    Public boolAutoReverseRoute As Boolean
    Public intRouterControlPort As Integer
    Public LoginName As String
    Public LoginPassword As String
End Class
