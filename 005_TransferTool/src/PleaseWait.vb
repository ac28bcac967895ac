''' <summary>
''' Class whose constructor only calls InitializeComponent to build its components.
''' </summary>
Public Class PleaseWait

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
