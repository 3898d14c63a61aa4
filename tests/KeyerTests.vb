''' <summary>Job 9: the CW keyer.</summary>
Public Class KeyerTests
    <Fact>
    Public Sub KeysTextCharacterByCharacterAndReportsEachOne()
        Dim SDR As SSDRlib = TestRadios.ConnectFirstRadio(TestRadios.Shack)
        Dim Sent As New List(Of Integer)
        ' The handler takes a lock because CharSent may be raised on another thread while the test
        ' reads Sent; each call passes the index of one keyed character.
        AddHandler SDR.CharSent, Sub(i)
                                     SyncLock Sent
                                         Sent.Add(i)
                                     End SyncLock
                                 End Sub
        SDR.CWX_Speed = 600
        SDR.CWX_Delay = 150
        Assert.Equal(600, SDR.CWX_Speed)
        Assert.Equal(150, SDR.CWX_Delay)
        Assert.True(SDR.CWX_SetMacro(0, "TEST"))
        ' Slot 0 is expected to take a macro, while slot 12 is expected to be refused.
        Assert.False(SDR.CWX_SetMacro(12, "X"))
        Dim Macro As String = ""
        Assert.True(SDR.CWX_GetMacro(0, Macro))
        Assert.Equal("TEST", Macro)
        Assert.Equal("TEST", SDR.CWX_Macros(0))

        ' CWX_Send returns the index of the first character it queued, so "CQ" takes First and
        ' First+1, "DE" starts at First+2, and the macro "TEST" at First+4, giving eight
        ' characters, First to First+7.
        Dim First As Integer = SDR.CWX_Send("CQ")
        Assert.Equal(First + 2, SDR.CWX_Send("DE", 1))
        Assert.Equal(First + 4, SDR.CWX_SendMacro(0))
        Assert.True(TestRadios.WaitFor(Function() Sent.Count = 8))
        Assert.Equal(Enumerable.Range(First, 8), Sent)
        Assert.Equal(First + 7, SDR.SentCharacterIndex)
        Assert.True(SDR.CharacterSent)

        ' Erased and cleared characters are never keyed.
        SDR.CWX_Send("ABCDEF")
        ' Erasing 2 of the six queued characters leaves four to key, so the count moves from 8 to
        ' 12.
        SDR.CWX_Erase(2)
        Assert.True(TestRadios.WaitFor(Function() Sent.Count = 12))
        SDR.CWX_Send("XYZ")
        SDR.CWX_ClearBuffer()
        ' This wait is expected to time out after half a second, because no character of "XYZ" may
        ' be reported once the buffer is cleared.
        Assert.False(TestRadios.WaitFor(Function() Sent.Count > 12, 0.5))
        Assert.Equal(First + 11, SDR.SentCharacterIndex)

        ' The expected 7.03 is the frequency of slice B, the transmit slice in the Shack radio
        ' file.
        Assert.Equal(7.03, SDR.CWX_GetTXFrequency(0, Macro))
    End Sub
End Class
