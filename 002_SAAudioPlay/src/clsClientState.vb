''' <summary>
''' State of one connected client, kept in DataMod's ClientStates by its socket ID.
''' </summary>
Friend Class clsClientState
    Public HasLoggedIn As Boolean
End Class
