Imports System.Speech
Imports System.Speech.Synthesis
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SA_AudioPlay
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SA_AudioPlay}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'SA_AudioPlay
        '
        Me.CanHandleSessionChangeEvent = True
        Me.CanShutdown = True
        Me.ServiceName = "SA_AudioPlay"

    End Sub

    ''' <summary>
    ''' Set things in motion so your service can do its work.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        StartService()
    End Sub

    ''' <summary>
    ''' Stop this service.
    ''' </summary>
    Protected Overrides Sub OnStop()
        SubScripPort.PortOpen = False
    End Sub

End Class
