''' <summary>Job 10: transmit power and the meters.</summary>
Public Class TransmitTests
    <Fact>
    Public Sub SetsPowerAndReadsTheMetersWhileTransmitting()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        SDR.RFPower = 50
        SDR.TunePower = 10
        Assert.Equal(50, SDR.MyRadio.RFPower)
        Assert.Equal(10, SDR.MyRadio.TunePower)
        SDR.Tune = True
        Assert.True(SDR.MyRadio.TXTune)
        ' The operator keys the radio.
        SDR.MyRadio.Mox = True
        ' Once keyed, SWR is expected to read at once the 1.5 from the meters line.
        Assert.Equal(1.5F, SDR.SWR)
        Assert.True(TestRadios.WaitFor(Function() SDR.Temperature = 42 AndAlso SDR.Volts = 13.8F))
        SDR.SelectSlice("A"c)
        ' The S-meter follows the selected slice, so A is selected before its -73 reading is
        ' awaited.
        Assert.True(TestRadios.WaitFor(Function() SDR.SMeter = -73))
        SDR.Tune = False
        SDR.MyRadio.Mox = False
        Assert.False(SDR.Tune)
        ' After Tune and Mox are off, SWR is expected back at 0.
        Assert.Equal(0F, SDR.SWR)
    End Sub

    <Fact>
    Public Sub SWRIsTheMeanOfThePositiveReadingsTakenWhileTransmitting()
        ' The file's SWR meter is set to 0, so only the readings fed below count.
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack.Replace("meters = 1.5", "meters = 0"))
        ' This reading comes before Mox is on, so it is left out of the mean.
        SDR.RADIO_SWRDataReady(9)
        SDR.MyRadio.Mox = True
        For i As Integer = 1 To 10
            SDR.RADIO_SWRDataReady(2)
            SDR.RADIO_SWRDataReady(0)
            SDR.RADIO_SWRDataReady(3)
        Next
        ' The zeros are dropped as non-positive, so the mean of ten 2s and ten 3s is 50 / 20 =
        ' 2.5.
        Assert.Equal(2.5F, SDR.SWR)
        SDR.MyRadio.Mox = False
    End Sub
End Class
