''' <summary>
''' User control whose four buttons each raise a matching public event, passing the button's own
''' sender and arguments through unchanged. A host handles these events to react to light requests
''' without reaching the buttons.
''' </summary>
Public Class SimpleSkin
    ''' <summary>
    ''' InitializeComponent creates the designer buttons, and their Handles clauses only receive
    ''' clicks once it has run.
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub
    Public Event LightFull(sender As Object, e As EventArgs)
    Public Event LightMedium(sender As Object, e As EventArgs)
    Public Event LightLow(sender As Object, e As EventArgs)
    Public Event LightOff(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Sender is the clicked button, not this control. Each button raises its own event.
    ''' </summary>
    Private Sub ButtonFull_Click(sender As Object, e As EventArgs) _
                  Handles ButtonFull.Click
        RaiseEvent LightFull(sender, e)
    End Sub

    Private Sub ButtonMed_Click(sender As Object, e As EventArgs) Handles ButtonMed.Click
        RaiseEvent LightMedium(sender, e)
    End Sub

    Private Sub ButtonLow_Click(sender As Object, e As EventArgs) Handles ButtonLow.Click
        RaiseEvent LightLow(sender, e)
    End Sub

    Private Sub ButtonOff_Click(sender As Object, e As EventArgs) Handles ButtonOff.Click
        RaiseEvent LightOff(sender, e)
    End Sub


End Class
