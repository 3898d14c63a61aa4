Imports projSDRAutoCenter

''' <summary>Job 4: the start's timer routine keeps the panadapter centred on the active slice.</summary>
Public Class AutoCenterTests
    <Fact>
    Public Sub RecentresOnlyWhenTheTunedSliceLeavesThePanadapter()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim frm As New frmDebug
        Dim Pan As Flex.Smoothlake.FlexLib.Panadapter = SDR.MyRadio.SliceList(0).Panadapter
        modMain.LastFrequency = 0

        modMain.CenterPanadapter(SDR, frm)
        Assert.Equal(14.1, Pan.CenterFreq)
        Assert.Equal("Slice Frequency = 14.074000 MHz" & vbLf & "Last Frequency = 0.000000 MHz" & vbLf &
                     "Panadapter Center = 14.100000 MHz" & vbLf & "Panadapter Low Limit = 14.000000 MHz" & vbLf &
                     "Panadapter High Limit = 14.200000 MHz" & vbLf & "Mode = USB", frm.txtDebugData.Text)

        ' The user tunes slice A above the panadapter on the radio: it follows.
        TestRadios.ChangeRadios(TestRadios.Shack.Replace("A | 14.074", "A | 14.300"), Function() SDR.SliceFrequency("A"c) = 14.3)
        modMain.CenterPanadapter(SDR, frm)
        Assert.Equal(14.3, Pan.CenterFreq)

        ' Tuned again, but within the panadapter: it stays.
        TestRadios.ChangeRadios(TestRadios.Shack.Replace("A | 14.074", "A | 14.250"), Function() SDR.SliceFrequency("A"c) = 14.25)
        modMain.CenterPanadapter(SDR, frm)
        Assert.Equal(14.3, Pan.CenterFreq)

        ' The panadapter moved away from a slice that was not tuned since: it is left there.
        Pan.CenterFreq = 14.8
        modMain.CenterPanadapter(SDR, frm)
        Assert.Equal(14.8, Pan.CenterFreq)
        Assert.Contains("Last Frequency = 14.250000 MHz", frm.txtDebugData.Text)
    End Sub

    <Fact>
    Public Sub SetPositionKeepsTheWindowOnTheScreen()
        Dim frm As New frmDebug
        frm.Show()
        frm.SetPosition(New Point(100000, 100000))
        Assert.True(Screen.PrimaryScreen.WorkingArea.Contains(frm.Bounds))
        Assert.Equal(Screen.PrimaryScreen.WorkingArea.Right - frm.Width, frm.Left)
        frm.Close()
    End Sub
End Class
