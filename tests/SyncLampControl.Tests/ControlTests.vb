Public Class ControlTests
    <Fact>
    Public Sub SimpleSkinButtonsRaiseTheirOwnEvents()
        Dim Skin As New SimpleSkin()
        Dim Heard As New List(Of String)
        AddHandler Skin.LightFull, Sub(s, e) Heard.Add("Full " & DirectCast(s, Button).Name)
        AddHandler Skin.LightMedium, Sub(s, e) Heard.Add("Medium " & DirectCast(s, Button).Name)
        AddHandler Skin.LightLow, Sub(s, e) Heard.Add("Low " & DirectCast(s, Button).Name)
        AddHandler Skin.LightOff, Sub(s, e) Heard.Add("Off " & DirectCast(s, Button).Name)
        For Each Name In {"ButtonFull", "ButtonMed", "ButtonLow", "ButtonOff"}
            Rig.Click(Skin, Name)
        Next
        Assert.Equal({"Full ButtonFull", "Medium ButtonMed", "Low ButtonLow", "Off ButtonOff"}, Heard)
    End Sub
End Class
