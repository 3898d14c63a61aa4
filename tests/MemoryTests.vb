Imports Flex.Smoothlake.FlexLib

''' <summary>Job 8: the radio's memories.</summary>
Public Class MemoryTests
    <Fact>
    Public Sub AddsEveryFieldAndRemovesWithoutTimeout()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim Events As New List(Of String)
        ' Each event is logged as a string in arrival order, so the exact sequence can be checked
        ' after the remove.
        AddHandler SDR.MemoryAdded, Sub(m) Events.Add("added " & m.Index)
        AddHandler SDR.MemoryRemoved, Sub(ByRef m As Memory) Events.Add("removed " & m.Index)
        AddHandler SDR.MemoryListChanged, Sub(sender, e) Events.Add("changed " & e.Added)
        ' Every field gets a distinct non-default value, so a field that is dropped or swapped on
        ' the way to the radio fails the comparison below.
        Dim Data As New MemoryData With {.Group = "Nets", .Owner = "W1AW", .Frequency = 146.52, .Name = "Calling",
            .Mode = "FM", .TuneStep = 5000, .OffsetDirection = FMTXOffsetDirection.Up, .RepeaterOffset = 0.6,
            .ToneMode = FMToneMode.CTCSS_TX, .ToneValue = "100.0", .SquelchOn = True, .SquelchLevel = 20,
            .RXFilterLow = -6000, .RXFilterHigh = 6000, .RTTYMark = 2295, .RTTYShift = 200, .DIGLOffset = 2210, .DIGUOffset = 1200}
        Dim Msg As String = ""
        Assert.True(SDR.AddMemory(Data, Msg), Msg)
        Dim mem As Memory = Assert.Single(SDR.MemoryList)
        ' The two arrays are compared position by position, so the order of the expected values
        ' must match the field list; Frequency is read back as Freq and TuneStep as Step.
        Assert.Equal(New Object() {"Nets", "W1AW", 146.52, "Calling", "FM", 5000, FMTXOffsetDirection.Up, 0.6,
                                   FMToneMode.CTCSS_TX, "100.0", True, 20, -6000, 6000, 2295, 200, 2210, 1200},
                     New Object() {mem.Group, mem.Owner, mem.Freq, mem.Name, mem.Mode, mem.Step, mem.OffsetDirection, mem.RepeaterOffset,
                                   mem.ToneMode, mem.ToneValue, mem.SquelchOn, mem.SquelchLevel, mem.RXFilterLow, mem.RXFilterHigh,
                                   mem.RTTYMark, mem.RTTYShift, mem.DIGLOffset, mem.DIGUOffset})

        ' The removed object is expected back through RemovedMemory, and the events to run added,
        ' list changed with Added True, removed, then list changed with Added False.
        Assert.True(SDR.RemoveMemory(mem, Msg), Msg)
        Assert.Same(mem, SDR.RemovedMemory)
        Assert.Empty(SDR.MemoryList)
        Assert.Equal({"added 0", "changed True", "removed 0", "changed False"}, Events)

        Assert.True(SDR.AddMemory(New MemoryData, Msg), Msg)
        Assert.True(SDR.AddMemory(New MemoryData, Msg), Msg)
        Assert.True(SDR.AddMemory(New MemoryData, Msg), Msg)
        ' Removing index 1 of three memories leaves indexes 0 and 2, so the remaining memories are
        ' not renumbered.
        Assert.True(SDR.RemoveMemory(1, Msg), Msg)
        Assert.Equal({0, 2}, SDR.MemoryList.Select(Function(m) m.Index))
        Assert.True(SDR.ClearMemories(Msg), Msg)
        ' The radio's own list is checked here, since SDR.MemoryList leaves some memories out.
        Assert.Empty(SDR.MyRadio.MemoryList)
    End Sub

    <Fact>
    Public Sub MemoriesWithoutFrequencyAreLeftOutOfTheList()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        ' A memory with frequency 0 is kept by the radio but expected to be missing from
        ' SDR.MemoryList.
        Assert.True(SDR.AddMemory(New MemoryData With {.Frequency = 0}))
        Assert.Empty(SDR.MemoryList)
        Assert.Single(SDR.MyRadio.MemoryList)
    End Sub

    <Fact>
    Public Sub OffsetDirectionsAndToneModesConvertBothWays()
        Assert.Equal(FMTXOffsetDirection.Down, SSDRlib.OffsetDirectionFromString("DOWN"))
        Assert.Equal(FMTXOffsetDirection.Up, SSDRlib.OffsetDirectionFromString("UP"))
        ' An unknown string is expected to fall back to Simplex.
        Assert.Equal(FMTXOffsetDirection.Simplex, SSDRlib.OffsetDirectionFromString("sideways"))
        Assert.Equal("DOWN", SSDRlib.OffsetDirectionToString(FMTXOffsetDirection.Down))
        Assert.Equal("UP", SSDRlib.OffsetDirectionToString(FMTXOffsetDirection.Up))
        Assert.Equal("SIMPLEX", SSDRlib.OffsetDirectionToString(FMTXOffsetDirection.Simplex))
        Assert.Equal(FMToneMode.CTCSS_TX, SSDRlib.ToneModeFromString("CTCSS_TX"))
        ' Likewise an unknown tone mode string is expected to fall back to Off.
        Assert.Equal(FMToneMode.Off, SSDRlib.ToneModeFromString("tone"))
        Assert.Equal("CTCSS_TX", SSDRlib.ToneModeToString(FMToneMode.CTCSS_TX))
        Assert.Equal("OFF", SSDRlib.ToneModeToString(FMToneMode.Off))
    End Sub
End Class
