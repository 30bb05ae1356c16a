Public Class SimpleSkin
    Sub New()
        InitializeComponent()
    End Sub
    Public Event LightFull(sender As Object, e As EventArgs)
    Public Event LightMedium(sender As Object, e As EventArgs)
    Public Event LightLow(sender As Object, e As EventArgs)
    Public Event LightOff(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Sender is the clicked button, not this control. Only this button's click is handled.
    ''' </summary>
    Private Sub ButtonFull_Click(sender As Object, e As EventArgs) _
                  Handles ButtonFull.Click
        RaiseEvent LightFull(sender, e)
    End Sub


End Class
