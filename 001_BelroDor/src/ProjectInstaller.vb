''' <summary>
''' Designer code installs this as service BelroDor, starting automatically under LocalSystem.
''' </summary>
Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub


End Class
