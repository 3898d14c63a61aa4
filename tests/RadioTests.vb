Imports System.Threading

''' <summary>Jobs 5 and 7: the connected radio's values, its connection, and the band plan.</summary>
Public Class RadioTests
    <Fact>
    Public Sub ReportsTheConnectedRadio()
        ' Both radios are listed, and the first, Shack, is the one expected to be connected.
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack & TestRadios.Portable)
        Dim Msg As String = ""
        ' The info line is built from the radio line's model, callsign, nickname and serial, with
        ' two spaces before the serial in parentheses.
        Assert.Equal("FLEX-6600 - W1AW - Shack  (s/n 1111)", SDR.MyRadioInfo)
        Assert.Equal("FLEX-6600", SDR.RadioModel)
        Assert.Equal(4, SDR.MaxSlices)
        ' The version comes from the SmartSDR entry of the radio's "SmartSDR=3.1.8#FPGA=1.2"
        ' versions string.
        Assert.Equal(New Version(3, 1, 8), SDR.CurrentVersion())
        Assert.True(SDR.RadioConnected())
        Assert.True(SDR.CheckRadioConnection(Msg))
        Assert.Equal("RADIO:  1111", Msg)
    End Sub

    <Fact>
    Public Sub VersionStringsWithoutAVersionComeBackAsMessages()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim Msg As String = ""
        ' Without any SmartSDR entry the message is "No version data found", while a SmartSDR
        ' entry without "=value" gives "Invalid Version String"; both return Nothing.
        SDR.MyRadio.Versions = "FPGA=1.2"
        Assert.Null(SDR.CurrentVersion(Msg))
        Assert.Equal("ERROR:  No version data found.", Msg)
        SDR.MyRadio.Versions = "FPGA=1.2#SmartSDR"
        Assert.Null(SDR.CurrentVersion(Msg))
        Assert.Equal("ERROR:  Invalid Version String.", Msg)
    End Sub

    <Fact>
    Public Sub ALostRadioEndsInFatalErrorAfterTimeOut()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim Fatal As String = Nothing
        AddHandler SDR.FatalError, Sub(sender, e) Fatal = e.Message
        ' Emptying the radio file takes the radio away; with the default 1 second timeout,
        ' FatalError is expected within the 10 seconds waited.
        TestRadios.SetRadios("")
        Assert.True(TestRadios.WaitFor(Function() Not IsNothing(Fatal), 10))
        Assert.Equal("Connection To radio lost!", Fatal)
        Dim Msg As String = ""
        Assert.Null(SDR.CurrentVersion(Msg))
        Assert.Equal("ERROR:  No Radio Connected.", Msg)
        Assert.False(SDR.CheckRadioConnection(Msg))
        Assert.Equal("Radio Not connected!", Msg)
    End Sub

    <Fact>
    Public Sub ARadioBackWithinTimeOutIsReconnected()
        ' The 3 second timeout leaves room for the helper thread to bring the radio back before
        ' the loss becomes fatal.
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack, 3)
        Dim Fatal As String = Nothing
        AddHandler SDR.FatalError, Sub(sender, e) Fatal = e.Message
        Dim Lost As Flex.Smoothlake.FlexLib.Radio = SDR.MyRadio
        Dim Back As Boolean = False
        ' The thread waits until the old Radio object reports itself disconnected, and only then
        ' restores the Shack file, so the radio is seen to drop and come back.
        Dim BringBack As New Thread(Sub()
                                        Do While Lost.Connected
                                            Thread.Sleep(10)
                                        Loop
                                        TestRadios.SetRadios(TestRadios.Shack)
                                        Back = True
                                    End Sub)
        BringBack.Start()
        TestRadios.SetRadios("")
        Assert.True(TestRadios.WaitFor(Function() Back AndAlso SDR.RadioConnected(), 10))
        Assert.False(TestRadios.WaitFor(Function() Not IsNothing(Fatal), 1))
        ' After the reconnect SDR.MyRadio is expected to be the same Radio object as before the
        ' loss.
        Assert.Same(Lost, SDR.MyRadio)
    End Sub

    <Fact>
    Public Sub NamesBandsByFrequencyAnd60mChannelsByMode()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        ' 14.074 falls in 20m, 148 in 2m, 10 is named WWV, and 14.5, outside any listed band,
        ' gives GEN.
        Assert.Equal("20m", SDR.FrequencyToBand(14.074))
        Assert.Equal("2m", SDR.FrequencyToBand(148))
        Assert.Equal("WWV", SDR.FrequencyToBand(10))
        Assert.Equal("GEN", SDR.FrequencyToBand(14.5))
        ' With a mode passed, 60m is matched by frequency and mode together: 5.332 counts for CW,
        ' 5.3305 for DIGU but not for CW, and 14.074 with USB is expected to give GEN.
        Assert.Equal("60m", SDR.FrequencyToBand(5.332, "CW"))
        Assert.Equal("60m", SDR.FrequencyToBand(5.3305, "DIGU"))
        Assert.Equal("GEN", SDR.FrequencyToBand(5.3305, "CW"))
        Assert.Equal("GEN", SDR.FrequencyToBand(14.074, "USB"))
        Assert.False(SDR.Is60m(5.332, "AM"))
    End Sub
End Class
