''' <summary>Jobs 1 to 3: the connect dialog finds the stand-in's radios and connects one.</summary>
Public Class ConnectTests
    <Fact>
    Public Sub ListsTheRadiosAndConnectsThePickedOne()
        ' Both radios are on the network at once, Shack first, so the list has two entries.
        TestRadios.SetRadios(TestRadios.Shack & TestRadios.Portable)
        Dim Listed As String() = Nothing
        Dim EnabledBeforePick As Boolean = True
        Using User As New DialogUser(
                Function(dlg)
                    ' Each step returns False until the dialog is in the state that step needs.
                    If Not dlg.lstRadios.Visible Then Return False
                    Listed = dlg.lstRadios.Items.Cast(Of String)().ToArray()
                    ' The Connect button's state is recorded before any pick, and it must be
                    ' disabled then.
                    EnabledBeforePick = dlg.btnConnect.Enabled
                    ' Index 1 is the second entry, Portable, with serial 2222.
                    dlg.lstRadios.SelectedIndex = 1
                    Return True
                End Function,
                Function(dlg)
                    If Not dlg.btnConnect.Enabled Then Return False
                    dlg.btnConnect.PerformClick()
                    Return True
                End Function)
            ' With an empty serial and AutoConnect False, nothing connects until the user picks a
            ' radio and clicks Connect.
            Dim SDR As New SSDRlib("Test", "1.0", New Bitmap(10, 10), "", False, True, 1)
            Assert.True(User.Done)
            ' Each entry reads model - callsign - nickname, then two spaces and "(s/n serial)".
            Assert.Equal({"FLEX-6600 - W1AW - Shack  (s/n 1111)", "FLEX-6400 - K1ABC - Portable  (s/n 2222)"}, Listed)
            Assert.False(EnabledBeforePick)
            Assert.True(SDR.RadioConnected())
            Assert.Equal("2222", SDR.MyRadio.Serial)
        End Using
    End Sub

    <Fact>
    Public Sub NoRadiosPanelWaitsAndRetryFindsARadioAddedMeanwhile()
        TestRadios.SetRadios("")
        Dim PanelTicks As Integer = 0
        Using User As New DialogUser(
                Function(dlg)
                    ' The panel has to stay up for ten checks before a radio is added, showing
                    ' that the dialog waits rather than giving up.
                    If dlg.lblNoRadiosTitle.Visible Then PanelTicks += 1
                    If PanelTicks < 10 Then Return False
                    TestRadios.SetRadios(TestRadios.Portable)
                    ' The stub's watcher reads every 50 ms and takes a change only after two reads
                    ' agree, so 200 ms covers at least two reads before Retry.
                    Threading.Thread.Sleep(200)
                    DialogUser.Click(dlg, "btnRetry")
                    Return True
                End Function)
            ' AutoConnect is True here, yet with no radios the no-radios panel is shown first.
            Dim SDR As New SSDRlib("Test", "1.0", New Bitmap(10, 10), "", True, True, 1)
            Assert.True(User.Done)
            Assert.True(SDR.RadioConnected())
            Assert.Equal("2222", SDR.MyRadio.Serial)
        End Using
    End Sub

    <Fact>
    Public Sub CloseOnNoRadiosLeadsToTheListWhereCancelConnectsNothing()
        TestRadios.SetRadios("")
        Dim ListedCount As Integer = -1
        Using User As New DialogUser(
                Function(dlg)
                    If Not dlg.lblNoRadiosTitle.Visible Then Return False
                    ' Closing the no-radios panel leads on to the radio list, which is still
                    ' empty.
                    DialogUser.Click(dlg, "btnClose")
                    Return True
                End Function,
                Function(dlg)
                    If Not dlg.lstRadios.Visible Then Return False
                    ListedCount = dlg.lstRadios.Items.Count
                    ' Cancel leaves nothing connected, so the connected index stays -1.
                    dlg.btnCancel.PerformClick()
                    Return True
                End Function)
            Dim SDR As New SSDRlib("Test", "1.0", New Bitmap(10, 10), "", True, True, 1)
            Assert.True(User.Done)
            Assert.Equal(0, ListedCount)
            Assert.False(SDR.RadioConnected())
            Assert.Equal(-1, SDR.ConnectedRadioIndex)
        End Using
    End Sub

    ''' <summary>
    ''' The first row connects Portable by its serial alone, without AutoConnect. The second has no
    ''' serial and connects the first listed radio, Shack.
    ''' </summary>
    <Theory>
    <InlineData("2222", False, "2222")>
    <InlineData("", True, "1111")>
    Public Sub SerialNumberOrAutoConnectsWithoutAClick(ByVal Serial As String, ByVal AutoConnect As Boolean, ByVal Connected As String)
        TestRadios.SetRadios(TestRadios.Shack & TestRadios.Portable)
        Dim SDR As New SSDRlib("Test", "1.0", New Bitmap(10, 10), Serial, AutoConnect, True, 1)
        Assert.True(SDR.RadioConnected())
        Assert.Equal(Connected, SDR.MyRadio.Serial)
    End Sub
End Class
