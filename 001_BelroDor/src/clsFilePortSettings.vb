''' <summary>
''' Serializable wrapper that holds an array of clsPortInfo port descriptions.
''' </summary>
<Serializable()> _
Public Class clsFilePortSettings
    Public arrPorts() As clsPortInfo
End Class
