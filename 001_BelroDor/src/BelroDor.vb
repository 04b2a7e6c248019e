Option Strict On
Option Explicit On

Public Class BelroDor

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            If StartService() Then
                ' The service started.
            Else
                ' OnStart still returns normally, so Windows reports the service as started. Only
                ' the event log shows the licence failure.
                EventLog.WriteEntry("Error Starting PortRouter Service - Check for valid License.")
                ' Did not start the service because the app is not licensed.
            End If
        Catch SysException As Exception
            EventLog.WriteEntry(Err.Description)
            ' Thrown on, so that the service is not reported as running.
            Throw
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        StopService()
    End Sub

End Class
