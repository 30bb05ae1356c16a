Public Class ControlTests
    <Fact>
    Public Sub SimpleSkinButtonsRaiseTheirOwnEvents()
        Dim Skin As New SimpleSkin()
        Dim Heard As New List(Of String)
        ' The sender is cast to Button, so each event must come from its own button, not from the
        ' control.
        AddHandler Skin.LightFull, Sub(s, e) Heard.Add("Full " & DirectCast(s, Button).Name)
        AddHandler Skin.LightMedium, Sub(s, e) Heard.Add("Medium " & DirectCast(s, Button).Name)
        AddHandler Skin.LightLow, Sub(s, e) Heard.Add("Low " & DirectCast(s, Button).Name)
        AddHandler Skin.LightOff, Sub(s, e) Heard.Add("Off " & DirectCast(s, Button).Name)
        For Each Name In {"ButtonFull", "ButtonMed", "ButtonLow", "ButtonOff"}
            Rig.Click(Skin, Name)
        Next
        Assert.Equal({"Full ButtonFull", "Medium ButtonMed", "Low ButtonLow", "Off ButtonOff"}, Heard)
    End Sub

    <Fact>
    Public Sub Ies4438StatusTabSendsItsCommandsAndShowsTheStatus()
        Using R As New Rig()
            Dim Lamp = DirectCast(R.Lamp("4438"), IES4438)
            Rig.StandInLamp("4438").Temperature = 42
            Rig.Click(Lamp, "Button3")
            Assert.Equal("OK", Rig.Find(Of TextBox)(Lamp, "TextBox3").Text.Trim())
            Assert.Equal(3, Rig.StandInLamp("4438").Level)
            Rig.Click(Lamp, "Button15")
            Assert.Equal({"Full", "42", "OK"}, {"Label1", "Label2", "Label3"}.Select(Function(N) Rig.Find(Of Label)(Lamp, N).Text))
            Rig.Click(Lamp, "Button11")
            Assert.Equal(0, Rig.StandInLamp("4438").Level)
        End Using
    End Sub

    <Fact>
    Public Sub FcpDialogGetsTheTableFromTheLampAndSendsTheGridBack()
        Using R As New Rig()
            R.Lamp("4438")
            Dim Fcp = Rig.StandInLamp("4438").Fcp
            Fcp(0) = "0103E8000A80000005"
            Fcp(1) = "0207D0001400000000"
            Using Dialog As New fFcpDialog With {.ComInterface = R.Tcp, .mIniParams = New IniParams With {.Serial = "0101"}}
                Rig.Click(Dialog, "Button6")
                Dim Grid = Rig.Find(Of DataGridView)(Dialog, "DataGridView1")
                ' Two entries plus the grid's empty new-entry row.
                Assert.Equal(3, Grid.Rows.Count)
                Assert.Equal(New Object() {CByte(0), CUShort(1000), "fixed number", CUShort(10), &H80000005UI}, Grid.Rows(0).Cells.Cast(Of DataGridViewCell).Select(Function(C) C.Value))
                Grid.Rows(1).Cells(1).Value = "3000"
                Grid.Rows(1).Cells(2).Value = "T1 trigger"
                Rig.ClickClosingMessageBoxes(Dialog, "Button5")
                Assert.Equal({"0103E8000A00000000", "030BB8001400000000"}, Fcp.Values)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FcpDialogReportsAFileThatIsNotAnFcpList()
        Dim FileName = IO.Path.Combine(Rig.TempDir(), "notfcp.xml")
        IO.File.WriteAllText(FileName, "<Lamps />")
        Using Dialog As New fFcpDialog()
            Rig.ClickClosingMessageBoxes(Dialog, "Button1", FileName)
            ' Only the empty new-entry row remains, so nothing from the refused file was loaded.
            Assert.Equal(1, Rig.Find(Of DataGridView)(Dialog, "DataGridView1").Rows.Count)
        End Using
    End Sub
End Class
