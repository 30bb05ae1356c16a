''' <summary>
''' The library's example host: opens the drivers to the lamps, identifies the lamps and shows one
''' window to switch them. Start the lamp stand-in first: SyncLampExample.exe [address].
''' </summary>
Module Program
    ''' <summary>
    ''' The lamps that SetAll and the poll timer walk, filled once in Main; list order is the order
    ''' each button and each tick reaches the lamps.
    ''' </summary>
    Private ReadOnly Lamps As New List(Of IesLamp)

    Private Sub Print(Level As Integer, Message As String)
        Console.WriteLine("[" & Level & "] " & Message)
    End Sub

    ''' <summary>
    ''' Sends the same request to each lamp in turn, so one button press reaches lamps on both the
    ''' TCP and the UDP interface.
    ''' </summary>
    Private Sub SetAll(Level As eLightRequest)
        Lamps.ForEach(Sub(L) L.SetLight(Level))
    End Sub

    ''' <summary>
    ''' Windows Forms and the modal FCP dialog need the main thread to be a single-threaded
    ''' apartment.
    ''' </summary>
    <STAThread>
    Sub Main(Args As String())
        Dim Address As String = If(Args.Length > 0, Args(0), "127.0.0.1")
        ' Both Open calls and, on closing, both Close calls report into this one string, which is
        ' printed once if it is not empty after opening.
        Dim errs As String = ""
        Dim Tcp As New clComInterfaceTcp With {.InterfaceParam = Address, .Log = AddressOf Print}
        Dim Udp As New clComInterfaceUdp With {.InterfaceParam = Address, .Log = AddressOf Print}
        Tcp.Open(errs)
        Udp.Open(errs)
        If errs <> "" Then Console.WriteLine("Open: " & errs)

        ' 4438 and 4432 wait for TCP answers; 4412 and 4416 set UDP retries.
        Dim Lamp4438 As New IES4438(New IniParams With {.Model = "4438", .Name = "IES4438", .Serial = "0101"})
        Lamps.AddRange({Lamp4438, New Ies4432(New IniParams With {.Model = "4432", .Name = "IES4432", .Serial = "0404"}),
                        New Ies4412(New IniParams With {.Model = "4412", .Name = "IES4412", .Serial = "0202"}),
                        New Ies4416(New IniParams With {.Model = "4416", .Name = "IES4416", .Serial = "0303"})})
        For Each Lamp In Lamps
            Lamp.Log = AddressOf Print
            ' If() needs one common type for both branches, so the TCP interface is cast to
            ' clComInterface; models 4438 and 4432 go over TCP, the others over UDP.
            Lamp.ComInterface = If(Lamp.Model = "4438" OrElse Lamp.Model = "4432", CType(Tcp, clComInterface), Udp)
            Lamp.Selected = True
            Dim ans As String = "", err As String = ""
            Lamp.Identify(ans, err)
            Console.WriteLine(Lamp.Name & " identifies as: " & If(err = "", ans, "error " & err))
        Next

        Dim Skin As New SimpleSkin()
        AddHandler Skin.LightFull, Sub() SetAll(eLightRequest.FullLight)
        AddHandler Skin.LightMedium, Sub() Console.WriteLine("Medium pressed: it has no eLightRequest.")
        AddHandler Skin.LightLow, Sub() SetAll(eLightRequest.LowLight)
        AddHandler Skin.LightOff, Sub() SetAll(eLightRequest.LightOff)
        Dim FcpButton As New Button With {.Text = "FCP editor of the IES4438", .AutoSize = True}
        AddHandler FcpButton.Click, Sub()
                                        ' The dialog shares the open TCP interface and the 4438's
                                        ' own IniParams; Using disposes it once the modal dialog
                                        ' has closed.
                                        Using Dialog As New fFcpDialog With {.ComInterface = Tcp, .mIniParams = Lamp4438.IniParams}
                                            Dialog.ShowDialog()
                                        End Using
                                    End Sub
        Dim StatusLabel As New Label With {.AutoSize = True}
        Dim Layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}
        ' The IES4438 itself is placed in the window as a control, beside the light buttons.
        Layout.Controls.AddRange({Skin, Lamp4438, FcpButton, StatusLabel})
        Dim Window As New Form With {.Text = "SyncLampControl example", .AutoSize = True}
        Window.Controls.Add(Layout)

        ' A Windows Forms timer, as its Tick event shows, so each tick runs on the UI thread and
        ' may set StatusLabel directly; the label then shows the Status of every lamp once a
        ' second.
        Dim Poll As New Timer With {.Interval = 1000}
        AddHandler Poll.Tick, Sub()
                                  Lamps.ForEach(Sub(L) L.UpdateStatus())
                                  StatusLabel.Text = String.Join(vbCrLf, Lamps.Select(
                                      Function(L) L.Name & ": " & L.Status.LightLevel.ToString() & ", " & L.Status.Temperature & " °C, " &
                                          If(L.Status.IsAnyError, "error", If(L.Status.IsAnyWarning, "warning", "ok"))))
                              End Sub
        Poll.Start()
        ' The timer is stopped before the interfaces are closed, so no later tick polls over a
        ' closed interface.
        AddHandler Window.FormClosed, Sub()
                                          Poll.Stop()
                                          Tcp.Close(errs)
                                          Udp.Close(errs)
                                      End Sub
        Application.Run(Window)
    End Sub
End Module
