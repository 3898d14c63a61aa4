Imports Flex.Smoothlake.FlexLib

''' <summary>Job 6: reading and tuning the radio's slices.</summary>
Public Class SliceTests
    <Fact>
    Public Sub ReadsAndTunesTheRadiosSlices()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        ' Each entry is the slice letter, the frequency to six decimals in MHz, and the mode.
        Assert.Equal({"A -- 14.074000 MHz USB", "B -- 7.030000 MHz CW"}, SDR.ListOfSlices)
        ' SelectSlice takes either a letter or a zero-based index; "B" maps to SliceList(1).
        Assert.True(SDR.SelectSlice("B"c))
        Assert.Same(SDR.MyRadio.SliceList(1), SDR.MySlice)
        Assert.True(SDR.SelectSlice(0))
        Assert.Same(SDR.MyRadio.SliceList(0), SDR.MySlice)
        ' These bounds are the last two fields of the slice lines in the Shack file.
        Assert.Equal(0.005, SDR.MinimumPanadapterBandwidth)
        Assert.Equal(14, SDR.MaximumPanadapterBandwidth)

        ' Setting SliceFrequency by letter or index writes through to the radio's Slice.Freq.
        SDR.SliceFrequency("A"c) = 14.2
        Assert.Equal(14.2, SDR.MyRadio.SliceList(0).Freq)
        SDR.SliceFrequency(1) = 7.1
        Assert.Equal(7.1, SDR.SliceFrequency("B"c))
        Assert.Equal("20m", SDR.SliceBand("A"c))
        Assert.Equal("40m", SDR.SliceBand(1))

        ' The active and tx flags in the radio file make A the active slice at index 0 and B the
        ' transmit slice at index 1.
        Assert.Equal(0, SDR.ActiveSliceIndex)
        Assert.Equal("A"c, SDR.ActiveSliceName)
        Assert.Equal(1, SDR.TransmitSliceIndex)
        Assert.Equal("40m", SDR.TransmitSliceBand)
        Assert.Equal("B"c, SDR.TXSliceName)
        Dim TX As Slice = Nothing
        Dim Band As String = ""
        Assert.True(SDR.GetTXSlice(TX, Band))
        Assert.Same(SDR.MyRadio.SliceList(1), TX)
        Assert.Equal("40m", Band)
        Dim Active As Slice = Nothing
        Assert.True(SDR.GetActiveSlice(Active))
        Assert.Same(SDR.MyRadio.SliceList(0), Active)
    End Sub

    <Fact>
    Public Sub MissingSlicesComeBackAsErrMsg()
        ' Both flags are blanked, so the radio has slices but none active and none transmitting.
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack.Replace("| active |", "| |").Replace("| tx |", "| |"))
        Dim Msg As String = ""
        Assert.False(SDR.SelectSlice("C"c, Msg))
        Assert.Equal("Slice 'C' not found!", Msg)
        ' TX and Band start with non-empty values, so the test shows GetTXSlice sets them to
        ' Nothing and "" when it fails.
        Dim TX As Slice = SDR.MyRadio.SliceList(0)
        Dim Band As String = "20m"
        Assert.False(SDR.GetTXSlice(TX, Band, Msg))
        Assert.Null(TX)
        Assert.Equal("", Band)
        Assert.StartsWith("No transmit slice found!", Msg)
        Dim Active As Slice = SDR.MyRadio.SliceList(0)
        Assert.False(SDR.GetActiveSlice(Active, Msg))
        Assert.Null(Active)
        Assert.StartsWith("No active slice found!", Msg)
        ' With no active or transmit slice the name falls back to '?', the index to -1 and the
        ' band to "".
        Assert.Equal("?"c, SDR.ActiveSliceName)
        Assert.Equal(-1, SDR.TransmitSliceIndex)
        Assert.Equal("", SDR.TransmitSliceBand)

        ' Only the radio line is kept, so every slice goes; the wait ends once the radio's slice
        ' list is empty.
        TestRadios.ChangeRadios(TestRadios.Shack.Split(ControlChars.Lf)(0), Function() SDR.MyRadio.SliceList.Count = 0)
        Assert.False(SDR.SelectSlice(0, Msg))
        ' SelectSlice's message is compared in full, while GetTXSlice's is checked only by its
        ' start.
        Assert.Equal("No slices foundd!", Msg)
        Assert.False(SDR.GetTXSlice(TX, Band, Msg))
        Assert.StartsWith("No slices found!", Msg)
    End Sub

    <Fact>
    Public Sub SlicesAddedOrRemovedOnTheRadioAreReported()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim Added As Slice = Nothing
        Dim Removed As Slice = Nothing
        Dim ListChanges As Integer = 0
        AddHandler SDR.SliceAdded, Sub(slc) Added = slc
        AddHandler SDR.SliceRemoved, Sub(slc) Removed = slc
        AddHandler SDR.SliceListChanged, Sub() ListChanges += 1

        ' Appending a line for slice C adds a third slice, expected at index 2, and the wait ends
        ' when SliceAdded has fired.
        TestRadios.ChangeRadios(TestRadios.Shack & "slice = C | 21.074 | USB | | 21.1 | 0.2 | 0.005 | 14", Function() Not IsNothing(Added))
        Assert.Equal(2, Added.Index)
        Assert.Same(Added, SDR.AddedSlice)
        Assert.True(SDR.ListOfSlicesChanged)
        ' Writing back the original file removes C, so SliceListChanged fires once for the add and
        ' once for the remove, two in all.
        TestRadios.ChangeRadios(TestRadios.Shack, Function() Not IsNothing(Removed))
        Assert.Same(Added, Removed)
        Assert.Same(Removed, SDR.RemovedSlice)
        Assert.Equal(2, ListChanges)
    End Sub
End Class
