''' <summary>
''' Serializable login of the service, read from SAAPStoreData.xml beside the exe.
''' </summary>
<Serializable()> _
Public Class clsStoreData
    Public UserName As String
    Public Password As String
End Class
