Imports System.IO

''' <summary>
''' Job 11, and the transmit band that SSDRlib's timer watches while the radio's GUI client runs:
''' a copy of a small program, run under a name starting with "SmartSDR", stands in for it.
''' </summary>
Public Class ClientTests
    Implements IDisposable

    Private ReadOnly Client As Process

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test here starts its own client process
    ''' and kills it in Dispose.
    ''' </summary>
    Public Sub New()
        Dim Program As String = Path.Combine(Path.GetTempPath(), "SmartSDR-Test")
        ' A copy of /bin/sleep is made under a name beginning "SmartSDR", so a process with that
        ' name runs for up to 60 seconds; the copy is kept and reused by later tests and runs.
        If Not File.Exists(Program) Then File.Copy("/bin/sleep", Program)
        Client = Process.Start(Program, "60")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Without this, the process would keep running until its 60 seconds are up, after the test
        ' has finished.
        Client.Kill()
    End Sub

    <Fact>
    Public Sub BindsToTheFirstSmartSDRClientOnConnectAndAgainOnceCleared()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Assert.True(SDR.ClientIsRunning())
        Assert.Equal("0x11", SDR.MyRadio.BoundClientID)
        ' Clearing the binding and then waiting shows that it is bound again with no further call
        ' from the test.
        SDR.MyRadio.BoundClientID = Nothing
        Assert.True(TestRadios.WaitFor(Function() SDR.MyRadio.BoundClientID = "0x11"))
    End Sub

    <Fact>
    Public Sub LeavesARadioBelow276Unbound()
        ' Replace changes every "slice" in the text, so a client line goes in front of each of
        ' Portable's slice lines.
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Portable.Replace("slice", "client = SmartSDR-Win | 0x11" & vbLf & "slice"))
        Assert.False(SDR.CanBindToClient)
        Assert.False(TestRadios.WaitFor(Function() Not IsNothing(SDR.MyRadio.BoundClientID), 1))
    End Sub

    <Fact>
    Public Sub BindingFailsWhenNoClientReports()
        ' The stub skips lines that start with "#", so with the client lines commented out, the
        ' radio reports no clients at all.
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack.Replace("client", "#client"), Bind:=False)
        Dim Msg As String = ""
        ' The binding is set beforehand, so the Null check below shows that a failed bind clears
        ' it.
        SDR.MyRadio.BoundClientID = "0x11"
        Assert.False(SDR.BindToClient(Msg))
        Assert.Equal("No clients found.", Msg)
        Assert.Null(SDR.MyRadio.BoundClientID)
    End Sub

    <Fact>
    Public Sub TheTimerReportsEachBandOfTheTransmitSlice()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim Changes As New List(Of String)
        AddHandler SDR.TransmitSliceBandChanged, Sub(sender As Object, ByRef e As TransmitSliceBandChangedEventArgs) Changes.Add(e.Slice & " " & e.Band)
        ' A first report arrives without any tuning; moving slice B to 14.2 MHz must then give
        ' exactly one more, for 20m.
        Assert.True(TestRadios.WaitFor(Function() Changes.Count = 1))
        SDR.SliceFrequency("B"c) = 14.2
        Assert.True(TestRadios.WaitFor(Function() Changes.Count = 2))
        Assert.Equal({"B 40m", "B 20m"}, Changes)
    End Sub
End Class
