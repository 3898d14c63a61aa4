' Wraps FlexLib radio discovery and connection behind a small form. The constructor starts the API
' and scans for radios, either picking one automatically or by serial number, or letting the user
' choose one. It then connects and can bind to a running SmartSDR client before starting a 100 ms
' timer. tmrSSDR_Tick then keeps the link alive: it reconnects within TimeOut seconds or raises
' FatalError, rebinds when the client returns, and raises TransmitSliceBandChanged when the
' transmit slice moves band. Radio and slice events are copied into public flags and properties
' (SWR average, SMeter, Volts, Temperature, added or removed slices and memories) and raised again
' as this class's own events. Memory add and remove calls pump messages until the radio's
' confirming event sets the AddedMemory or _memoryremoved handshake.
Imports Flex.Smoothlake.FlexLib

Partial Public Class SSDRlib

    ''' <summary>
    ''' Carries the index that MyCWX reports for the character it has just sent; see
    ''' CWX_CharSentEventHandler.
    ''' </summary>
    Public Delegate Sub CharSentEventHandler(ByVal CharacterIndex As Integer)
    ''' <summary>
    ''' Selects which panels the form shows; only the private DisplayMode setter reads it.
    ''' </summary>
    Private Enum DisplayModes
        Connect
        Looking
        NoRadios
    End Enum

    ''' <summary>
    ''' Shares its name with the FlexLib enum, so inside this class the FlexLib type must be written
    ''' in full, as the Shared converter functions below do.
    ''' </summary>
    Public Enum FMTXOffsetDirection
        Down
        Simplex
        Up
    End Enum

    ''' <summary>
    ''' Also shadows the FlexLib enum of the same name; ToneModeFromString and ToneModeToString name
    ''' the FlexLib one in full for that reason.
    ''' </summary>
    Public Enum FMToneMode
        Off
        CTCSS_TX
    End Enum

    ''' <summary>
    ''' Handler signatures for the events below; each RADIO_ handler receives the FlexLib object and
    ''' passes it on unchanged.
    ''' </summary>
    Public Delegate Sub MemoryAddedEventHandler(ByVal m As Memory)
    Public Delegate Sub MemoryListChangedEventHandler(ByVal sender As Object, ByVal e As MemoryListChangedEventArgs)
    Public Delegate Sub MemoryRemovedEventHandler(ByRef m As Memory)
    Public Delegate Sub SliceAddedEventHandler(ByVal slc As Slice)
    Public Delegate Sub SliceListChangedEventHandler()
    Public Delegate Sub SliceRemovedEventHandler(ByVal slc As Slice)
    Public Delegate Sub TXBandSettingsAddedEventHandler(ByRef txbs As TxBandSettings)
    Public Delegate Sub TXBandSettingsRemovedEventHandler(ByRef txbs As TxBandSettings)
    Public Delegate Sub TransmitSliceBandChangedEventHandler(ByVal sender As Object, ByRef e As TransmitSliceBandChangedEventArgs)

    ''' <summary>
    ''' Band labels returned by FrequencyToBand and used as values in BandNames.
    ''' </summary>
    Public Const BAND_160m As String = "160m"
    Public Const BAND_80m As String = "80m"
    Public Const BAND_60m As String = "60m"
    Public Const BAND_40m As String = "40m"
    Public Const BAND_30m As String = "30m"
    Public Const BAND_20m As String = "20m"
    Public Const BAND_17m As String = "17m"
    Public Const BAND_15m As String = "15m"
    Public Const BAND_12m As String = "12m"
    Public Const BAND_10m As String = "10m"
    Public Const BAND_6m As String = "6m"
    Public Const BAND_4m As String = "4m"
    Public Const BAND_2m As String = "2m"
    Public Const BAND_Gen As String = "GEN"
    Public Const BAND_2200m As String = "2200m"
    Public Const BAND_630m As String = "630m"
    Public Const MODE_CW As String = "CW"
    Public Const MODE_LSB As String = "LSB"
    Public Const MODE_USB As String = "USB"
    Public Const MODE_DIGL As String = "DIGL"
    Public Const MODE_DIGU As String = "DIGU"
    Public Const MODE_RTTY As String = "RTTY"
    Public Const MODE_AM As String = "AM"
    Public Const MODE_SAM As String = "SAM"
    Public Const MODE_FM As String = "FM"
    Public Const MODE_NFM As String = "NFM"
    Public Const MODE_DFM As String = "DFM"
    Public Const OFFSET_DOWN As String = "DOWN"
    Public Const OFFSET_SIMPLEX As String = "SIMPLEX"
    Public Const OFFSET_UP As String = "UP"
    Public Const TONE_OFF As String = "OFF"
    Public Const TONE_TX As String = "CTCSS_TX"

    ''' <summary>
    ''' Declared here, but radios are found and indexed through API.RadioList.
    ''' </summary>
    Public Radios As New List(Of Radio)

    ''' <summary>
    ''' WithEvents fields: assigning a new object hooks the Handles clauses below to it, and
    ''' assigning Nothing unhooks them, so SelectRadio and SelectSlice decide which radio and slice
    ''' feed events.
    ''' </summary>
    Public WithEvents MyRadio As Radio = Nothing
    Public WithEvents MySlice As Slice = Nothing
    Public WithEvents MyPanadapter As Panadapter = Nothing
    Public WithEvents MyCWX As CWX = Nothing

    ''' <summary>
    ''' Set only to its initial empty value; the program name goes to API.ProgramName.
    ''' </summary>
    Private MyName As String = ""
    ''' <summary>
    ''' When True, ScanRadios with no serial number takes the first radio found, and the Connect
    ''' button is hidden.
    ''' </summary>
    Private AutoConnect As Boolean = False
    ''' <summary>
    ''' True only while ConnectToRadio runs; the timer and CheckRadioConnection then leave the
    ''' connection alone.
    ''' </summary>
    Private ConnectionInProgress As Boolean = False
    Private NrSMeter As Integer = 0
    Private NrSWR As Integer = 0
    Private propSWR As Single = 0
    Private SerialNumber As String = ""
    ''' <summary>
    ''' Seconds; used as the scan length in ScanRadios and as the reconnect window in tmrSSDR_Tick.
    ''' </summary>
    Private TimeOut As Double = 17

    ''' <summary>
    ''' Polled monitor for the connection; it is started only after the constructor has connected.
    ''' </summary>
    Private WithEvents tmrSSDR As New Timer

    Private MyClient As GUIClient

    ''' <summary>
    ''' Set by RADIO_MemoryRemoved and cleared by RemoveMemory once it has seen it, so each removal
    ''' waits for its own event.
    ''' </summary>
    Private _memoryremoved As Boolean = False
    ''' <summary>
    ''' Last band reported for the transmit slice. Its empty start value makes the first tick that
    ''' finds a transmit slice raise TransmitSliceBandChanged.
    ''' </summary>
    Private PrevTXBand As String = ""
    ''' <summary>
    ''' Index of the memory the radio last announced; -1 means none pending. AddMemory waits for it
    ''' to leave -1 and resets it afterwards.
    ''' </summary>
    Private AddedMemory As Integer = -1

    ''' <summary>
    ''' Runs the whole startup dialog synchronously: scan, optional manual pick, connect, optional
    ''' client bind. Every failure path raises FatalError and closes the form, so a handler should
    ''' already be attached. _time is in seconds, and _bind sets BindingRequired.
    ''' </summary>
    Public Sub New(ByVal strName As String, ByVal strVersion As String, ByVal imgLogo As System.Drawing.Image, Optional ByVal _serial As String = "", Optional ByVal _auto As Boolean = False, Optional ByVal _bind As Boolean = True, Optional ByVal _time As Double = 17)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        API.ProgramName = strName
        ' Init is called before handlers are attached and before any scan reads API.RadioList.
        API.Init()
        API.IsGUI = False
        AddHandler API.RadioAdded, AddressOf API_RadioAdded
        AddHandler API.RadioRemoved, AddressOf API_RadioRemoved

        ' These are stored before the first ScanRadios call, which reads them.
        AutoConnect = _auto
        BindingRequired = _bind
        SerialNumber = _serial
        TimeOut = _time

        ' Lays out the logo, name and version before the form is first shown.
        FormatConnectPanel(imgLogo, strName, strVersion)

        ' With auto-connect the user never picks, so the button is hidden.
        btnConnect.Visible = Not AutoConnect

        lblNoRadiosText2.Text = Replace(lblNoRadiosText2.Text, "<name>", strName)

        ' Shows the progress bar panel while ScanRadios runs.
        DisplayMode = DisplayModes.Looking

        ' Modeless Show is needed because the loops below keep the form alive by calling
        ' Application.DoEvents themselves rather than running a modal loop.
        Me.Show()

        ' -1 means no radio chosen yet. Later steps treat it as "ask the user".
        SelectedRadio = -1

        Dim blnRetry As Boolean = False

        ' Scans repeatedly while the user answers Retry. A scan that returns -1 with radios
        ' present leaves the loop and falls through to the manual list.
        Do
            DisplayMode = DisplayModes.Looking

            ' Returns a RadioList index only when auto-connect or a serial number picks one;
            ' otherwise the full TimeOut runs and -1 comes back.
            SelectedRadio = ScanRadios(CInt(TimeOut), AutoConnect, SerialNumber)

            ' An empty list after the whole scan means nothing answered discovery.
            If API.RadioList.Count = 0 Then
                DisplayMode = DisplayModes.NoRadios
                ' Waits, pumping messages, until Retry or Close answers. Cancel raises FatalError
                ' and Retry scans again. Any other result, including Abort from Close, ends the
                ' loop.
                DialogResult = DialogResult.None
                Do While DialogResult = DialogResult.None
                    Application.DoEvents()
                Loop
                Select Case DialogResult
                    Case DialogResult.Cancel
                        Dim args As New FatalErrorEventArgs()
                        args.Message = "No radios found!"
                        RaiseEvent FatalError(Me, args)
                    Case DialogResult.Retry
                        DisplayMode = DisplayModes.Looking
                        blnRetry = True
                End Select
            Else
                blnRetry = False
            End If
        Loop While blnRetry

        ' No automatic choice was made, so the user picks from the list. The chosen list index is
        ' later passed to ConnectToRadio as an API.RadioList index.
        If SelectedRadio = -1 Then
            lstRadios.Items.AddRange(ListOfRadios.ToArray)
            DisplayMode = DisplayModes.Connect
            ' Pumps messages until btnConnect sets OK or btnCancel sets Cancel.
            Do Until DialogResult = Windows.Forms.DialogResult.Cancel Or DialogResult = Windows.Forms.DialogResult.OK
                ' Keeps Connect disabled until lstRadios_SelectedIndexChanged has stored a
                ' selection.
                btnConnect.Enabled = Not SelectedRadio = -1
                Application.DoEvents()
            Loop
        End If

        ' Covers both a cancelled pick and a pick that never produced an index.
        If SelectedRadio = -1 Or DialogResult = Windows.Forms.DialogResult.Cancel Then
            Dim args As New FatalErrorEventArgs()
            args.Message = "No radios selected!"
            RaiseEvent FatalError(Me, args)
            Me.Close()
        Else
            Dim ErrMsg As String = ""
            ' ConnectToRadio also sets MyRadio, MyCWX and ConnectedRadioIndex through SelectRadio.
            If Not ConnectToRadio(SelectedRadio, ErrMsg) Then
                Dim args As New FatalErrorEventArgs()
                args.Message = ErrMsg
                RaiseEvent FatalError(Me, args)
                Me.Close()
            Else
                ' The radio's version string can arrive after Connect returns, so the code waits
                ' up to 10 s for CurrentVersion to parse before deciding whether binding is
                ' possible.
                If BindingRequired Then
                    ' Example: started at 12:00:00, the wait ends at 12:00:10 even if no version
                    ' has appeared.
                    Dim tEnd As DateTime = DateAdd(DateInterval.Second, 10, Now)
                    Do While IsNothing(CurrentVersion(ErrMsg)) And Now < tEnd
                        Application.DoEvents()
                    Loop
                    ' Called again so ErrMsg holds the latest failure text for the FatalError
                    ' message.
                    If IsNothing(CurrentVersion(ErrMsg)) Then
                        Dim args As New FatalErrorEventArgs()
                        args.Message = ErrMsg
                        RaiseEvent FatalError(Me, args)
                        Me.Close()
                        Exit Sub
                    End If
                    ' Binding is attempted only when the version is at least 2.7.6. An older
                    ' version is not an error, and startup continues unbound.
                    If CanBindToClient Then
                        If Not BindToClient(ErrMsg) Then
                            Dim args As New FatalErrorEventArgs()
                            args.Message = ErrMsg
                            RaiseEvent FatalError(Me, args)
                            Me.Close()
                            Exit Sub
                        End If
                    End If
                End If
                ' 100 ms between ticks; each tick disables the timer while it works.
                tmrSSDR.Interval = 100
                tmrSSDR.Enabled = True
                ' The form is only needed for startup; connection upkeep continues in
                ' tmrSSDR_Tick.
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when there is no radio, it is disconnected, or no slice is active.
    ''' </summary>
    Public ReadOnly Property ActiveSliceIndex As Integer
        Get
            ActiveSliceIndex = -1
            If Not IsNothing(MyRadio) Then
                If MyRadio.Connected Then
                    If Not IsNothing(MyRadio.ActiveSlice) Then
                        ActiveSliceIndex = MyRadio.ActiveSlice.Index
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Slice letters are index + 65 in ASCII, so index 0 gives 'A' and index 2 gives 'C'; '?' means
    ''' no active slice.
    ''' </summary>
    Public ReadOnly Property ActiveSliceName As Char
        Get
            ActiveSliceName = "?"
            If Not IsNothing(MyRadio) Then
                If MyRadio.Connected Then
                    If Not IsNothing(MyRadio.ActiveSlice) Then
                        ActiveSliceName = Chr(MyRadio.ActiveSlice.Index + 65)
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Fixed lookup from integer keys to the band constants above; it is built once per instance
    ''' and never modified.
    ''' </summary>
    Public ReadOnly Property BandNames() As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {{0, BAND_160m}, {1, BAND_80m}, {2, BAND_60m}, {3, BAND_40m}, {4, BAND_30m}, {5, BAND_20m}, {6, BAND_17m}, {8, BAND_15m}, {9, BAND_12m}, {10, BAND_10m}, {11, BAND_6m}, {12, BAND_4m}, {13, BAND_2m}, {14, BAND_160m}, {15, BAND_2200m}, {16, BAND_630m}}

    Public Property RemovedMemory As Memory = Nothing

    Public Property AddedSlice As Slice = Nothing
    Public Property RemovedSlice As Slice = Nothing
    Public Property BindingRequired As Boolean = False
    Public Property CharacterSent As Boolean = False
    Public Property ConnectedRadioIndex As Integer = -1

    ''' <summary>
    ''' Uses the same format as RadioInfo, but reads the radio at ConnectedRadioIndex, so it stays
    ''' empty until SelectRadio has succeeded.
    ''' </summary>
    Public ReadOnly Property MyRadioInfo As String
        Get
            If ConnectedRadioIndex = -1 Then
                Return ""
            Else
                Return API.RadioList(ConnectedRadioIndex).Model & " - " & API.RadioList(ConnectedRadioIndex).Callsign & " - " & API.RadioList(ConnectedRadioIndex).Nickname & "  (s/n " & API.RadioList(ConnectedRadioIndex).Serial & ")"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Empty until a radio is selected, which makes MaxSlices return 0 before then.
    ''' </summary>
    Public ReadOnly Property RadioModel As String
        Get
            If ConnectedRadioIndex = -1 Then
                Return ""
            Else
                Return API.RadioList(ConnectedRadioIndex).Model
            End If
        End Get
    End Property

    ''' <summary>
    ''' True when the connected radio's SmartSDR version is 2.7.6 or above; read on each call.
    ''' </summary>
    Public ReadOnly Property CanBindToClient As Boolean
        Get
            Return CurrentVersion() >= New Version(2, 7, 6)
        End Get
    End Property

    ''' <summary>
    ''' The CWX_ members pass straight through to MyCWX, which is set by SelectRadio, so they need a
    ''' selected radio.
    ''' </summary>
    Public Property CWX_Delay As Integer
        Get
            Return MyCWX.Delay
        End Get
        Set(value As Integer)
            MyCWX.Delay = value
        End Set
    End Property

    Public ReadOnly Property CWX_Macros As String()
        Get
            Return MyCWX.Macros
        End Get
    End Property

    Public Property CWX_Speed As Integer
        Get
            Return MyCWX.Speed
        End Get
        Set(value As Integer)
            MyCWX.Speed = value
        End Set
    End Property

    ''' <summary>
    ''' Switches panels and resizes the form. Looking and Connect share one spot: the progress panel
    ''' is moved onto the list's location, and only one of the two is visible.
    ''' </summary>
    Private WriteOnly Property DisplayMode As DisplayModes
        Set(value As DisplayModes)
            Select Case value
                Case DisplayModes.Connect
                    ' Both Connect and Looking size the form to pnlConnect.
                    Me.ClientSize = pnlConnect.Size
                    pnlLooking.Location = lstRadios.Location
                    pnlConnect.Visible = True
                    lstRadios.Visible = True
                    pnlLooking.Visible = False
                    pnlNoRadios.Visible = False
                Case DisplayModes.Looking
                    Me.ClientSize = pnlConnect.Size
                    pnlLooking.Location = lstRadios.Location
                    pnlConnect.Visible = True
                    lstRadios.Visible = False
                    pnlLooking.Visible = True
                    pnlNoRadios.Visible = False
                Case DisplayModes.NoRadios
                    ' NoRadios replaces the connect panel entirely, so the form takes that panel's
                    ' size and puts it at the origin.
                    Me.ClientSize = pnlNoRadios.Size
                    pnlNoRadios.Location = New System.Drawing.Point(0, 0)
                    pnlConnect.Visible = False
                    pnlNoRadios.Visible = True
                Case Else
                    Dim args As New FatalErrorEventArgs()
                    args.Message = "Invalid display mode!"
                    RaiseEvent FatalError(Me, args)
                    Me.Close()
            End Select
            ' Forces a repaint now, because the callers are in tight DoEvents loops and not a
            ' normal message loop.
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Builds one display string per radio in API.RadioList order and skips exact duplicates. On
    ''' any exception it returns an empty list instead of failing the form.
    ''' </summary>
    Private ReadOnly Property ListOfRadios As List(Of String)
        Get
            Try
                Dim strRadio As String = ""
                Dim lst As New List(Of String)
                For Each r As Radio In API.RadioList
                    strRadio = RadioInfo(r)
                    ' Two radios with identical model, callsign, nickname and serial produce one
                    ' entry.
                    If Not lst.Contains(strRadio) Then lst.Add(strRadio)
                Next
                Return lst
            Catch ex As Exception
                Return New List(Of String)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each entry is the slice letter, " -- ", then the slice's own ToString. With zero slices the
    ''' array is declared with bound -1, giving an empty array.
    ''' </summary>
    Public ReadOnly Property ListOfSlices As String()
        Get
            Dim NrSlices As Integer = MyRadio.SliceList.Count
            Dim lst(NrSlices - 1) As String
            For i As Integer = 0 To NrSlices - 1
                lst(i) = Chr(65 + MyRadio.SliceList(i).Index) & " -- " & MyRadio.SliceList(i).ToString
            Next
            Return lst
        End Get
    End Property

    Public Property ListOfSlicesChanged As Boolean = False

    Public ReadOnly Property MaximumPanadapterBandwidth As Double
        Get
            Return MySlice.Panadapter.MaxBandwidth
        End Get
    End Property

    ''' <summary>
    ''' Maps the model string to a slice count. Any other model, or no radio (empty RadioModel),
    ''' returns 0.
    ''' </summary>
    Public ReadOnly Property MaxSlices As Integer
        Get
            Select Case RadioModel
                Case "FLEX-6300"
                    Return 2
                Case "FLEX-6400"
                    Return 2
                Case "FLEX-6400M"
                    Return 2
                Case "FLEX-6500"
                    Return 4
                Case "FLEX-6600"
                    Return 4
                Case "FLEX-6600M"
                    Return 4
                Case "FLEX-6700"
                    Return 8
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns a new list holding only memories with a positive frequency; the radio's own list is
    ''' not changed.
    ''' </summary>
    Public ReadOnly Property MemoryList As List(Of Memory)
        Get
            Dim lst As New List(Of Memory)
            For Each mem As Memory In MyRadio.MemoryList
                If mem.Freq > 0 Then lst.Add(mem)
            Next
            Return lst
        End Get
    End Property

    Public ReadOnly Property MinimumPanadapterBandwidth As Double
        Get
            Return MySlice.Panadapter.MinBandwidth
        End Get
    End Property

    Public ReadOnly Property ModeNames As String() = {MODE_CW, MODE_LSB, MODE_USB, MODE_DIGL, MODE_DIGU, MODE_RTTY, MODE_AM, MODE_SAM, MODE_FM, MODE_NFM, MODE_DFM}

    ''' <summary>
    ''' Default property, so an instance indexed by a Radio returns its description: model, callsign
    ''' and nickname joined by " - ", then the serial in parentheses.
    ''' </summary>
    Default Public ReadOnly Property RadioInfo(ByVal r As Radio) As String
        Get
            Return r.Model & " - " & r.Callsign & " - " & r.Nickname & "  (s/n " & r.Serial & ")"
        End Get
    End Property

    Public Property RadioListChanged As Boolean = False

    ''' <summary>
    ''' -1 from the getter means no radio. The setter does nothing in that case.
    ''' </summary>
    Public Property RFPower As Integer
        Get
            If IsNothing(MyRadio) Then
                Return -1
            Else
                Return MyRadio.RFPower
            End If
        End Get
        Set(value As Integer)
            If Not IsNothing(MyRadio) Then
                MyRadio.RFPower = value
            End If
        End Set
    End Property

    Public Property SelectedRadio As Integer
    Public Property SentCharacterIndex As Integer = -1

    Public ReadOnly Property SliceBand(ByVal strSlice As Char) As String
        Get
            Return FrequencyToBand(SliceFrequency(strSlice))
        End Get
    End Property

    Public ReadOnly Property SliceBand(ByVal Index As Integer) As String
        Get
            Return FrequencyToBand(SliceFrequency(Index))
        End Get
    End Property

    Public ReadOnly Property SliceBand(ByVal slc As Slice) As String
        Get
            Return FrequencyToBand(slc.Freq)
        End Get
    End Property

    ''' <summary>
    ''' Looks the slice up by letter ('A' = index 0). The getter returns 0 when no slice matches;
    ''' the setter changes every matching slice and does nothing if none match.
    ''' </summary>
    Public Property SliceFrequency(ByVal strSlice As Char) As Double
        Get
            For Each slc As Slice In MyRadio.SliceList
                If Chr(slc.Index + 65) = strSlice Then
                    Return slc.Freq
                End If
            Next
            Return 0
        End Get
        Set(ByVal value As Double)
            For Each slc As Slice In MyRadio.SliceList
                If Chr(slc.Index + 65) = strSlice Then
                    slc.Freq = value
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Index here is the position in MyRadio.SliceList, not the slice's own Index, and it throws
    ''' when out of range.
    ''' </summary>
    Public Property SliceFrequency(ByVal Index As Integer) As Double
        Get
            Return MyRadio.SliceList(Index).Freq
        End Get
        Set(ByVal value As Double)
            MyRadio.SliceList(Index).Freq = value
        End Set
    End Property

    Public Property SMeter As Single
    ''' <summary>
    ''' The reader gets the running average of SWR samples taken while transmitting. The private
    ''' setter, fed by RADIO_SWRDataReady, adds samples to that average.
    ''' </summary>
    Public Property SWR As Single
        Get
            Dim intPC As Integer = 1
            ' Returns 0 at once when not transmitting, so no wait happens.
            If Not MyRadio.Mox Then
                SWR = 0
                Return 0
            End If
            ' Makes up to three rounds. Each round pumps messages until 20 samples have been
            ' averaged or transmit stops, and the loop leaves early once the average is above 0.
            Do
                Do While NrSWR < 20 And MyRadio.Mox
                    Application.DoEvents()
                Loop
                If propSWR > 0 Then
                    Exit Do
                End If
                intPC += 1
            Loop Until intPC > 3
            ' Resetting the count makes the next positive sample replace the old average outright:
            ' (0 × old + v) / 1 = v.
            NrSWR = 0
            Return propSWR
        End Get
        Private Set(value As Single)
            ' Only positive readings count; zero or negative values leave both the average and the
            ' count unchanged.
            If value > 0 Then
                ' Incremental mean. Example: after 2 samples averaging 1.5, a reading of 1.8 gives
                ' (2 × 1.5 + 1.8) / 3 = 1.6, and the count becomes 3.
                propSWR = (NrSWR * propSWR + value) / (NrSWR + 1)
                NrSWR += 1
            End If
        End Set
    End Property

    Public Property Temperature As Single

    ''' <summary>
    ''' Prefers the radio's TransmitSlice. If that is Nothing, it falls back to the first slice
    ''' flagged IsTransmitSlice, and returns Nothing when there is no radio, no connection or no
    ''' slice.
    ''' </summary>
    Public ReadOnly Property TransmitSlice As Slice
        Get
            If Not IsNothing(MyRadio) Then
                If MyRadio.Connected Then
                    If MyRadio.SliceList.Count > 0 Then
                        If Not IsNothing(MyRadio.TransmitSlice) Then
                            Return MyRadio.TransmitSlice
                        Else
                            For Each slc As Slice In MyRadio.SliceList
                                If slc.IsTransmitSlice Then
                                    Return slc
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Empty string when there is no transmit slice; otherwise the FrequencyToBand label for its
    ''' frequency.
    ''' </summary>
    Public ReadOnly Property TransmitSliceBand As String
        Get
            If IsNothing(TransmitSlice) Then
                Return ""
            Else
                Return FrequencyToBand(TransmitSlice.Freq)
            End If
        End Get
    End Property

    Public ReadOnly Property TransmitSliceIndex As Integer
        Get
            If IsNothing(TransmitSlice) Then
                Return -1
            Else
                Return TransmitSlice.Index
            End If
        End Get
    End Property
    ''' <summary>
    ''' The getter returns False without a radio, and the setter is ignored then.
    ''' </summary>
    Public Property Tune As Boolean
        Get
            If IsNothing(MyRadio) Then
                Return False
            Else
                Return MyRadio.TXTune
            End If
        End Get
        Set(value As Boolean)
            If Not IsNothing(MyRadio) Then
                SWR = 0
                ' Clearing the sample count before tuning starts makes the next SWR reading
                ' average only samples from this tune.
                NrSWR = 0
                MyRadio.TXTune = value
            End If
        End Set
    End Property

    Public Property TunePower As Integer
        Get
            If IsNothing(MyRadio) Then
                Return -1
            Else
                Return MyRadio.TunePower
            End If
        End Get
        Set(value As Integer)
            If Not IsNothing(MyRadio) Then
                MyRadio.TunePower = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike TransmitSlice, this reads only MyRadio.TransmitSlice and has no IsTransmitSlice
    ''' fallback, so it can return '?' while TransmitSlice finds a slice.
    ''' </summary>
    Public ReadOnly Property TXSliceName As Char
        Get
            TXSliceName = "?"
            If Not IsNothing(MyRadio) Then
                If MyRadio.Connected AndAlso MyRadio.SliceList.Count > 0 Then
                    If Not IsNothing(MyRadio.TransmitSlice) Then
                        TXSliceName = Chr(MyRadio.TransmitSlice.Index + 65)
                    End If
                End If
            End If
        End Get
    End Property

    Public Property Volts As Single

    Public Event CharSent As CharSentEventHandler
    Public Event MemoryAdded As MemoryAddedEventHandler
    Public Event MemoryListChanged As MemoryListChangedEventHandler
    Public Event MemoryRemoved As MemoryRemovedEventHandler
    Public Event SliceAdded As SliceAddedEventHandler
    Public Event SliceListChanged As SliceListChangedEventHandler
    Public Event SliceRemoved As SliceRemovedEventHandler
    Public Event TransmitSliceBandChanged As TransmitSliceBandChangedEventHandler
    Public Event TXBandSettingsAdded As TXBandSettingsAddedEventHandler
    Public Event TXBandSettingsRemoved As TXBandSettingsRemovedEventHandler
    Public Event FatalError As EventHandler(Of FatalErrorEventArgs)

    ''' <summary>
    ''' Only raises a flag; tmrSSDR_Tick clears it the next time the form is visible.
    ''' </summary>
    Public Sub API_RadioAdded(ByVal r As Radio)
        RadioListChanged = True
    End Sub

    Public Sub API_RadioRemoved(ByVal r As Radio)
        RadioListChanged = True
    End Sub

    ''' <summary>
    ''' Stores the index and a flag for callers that poll, then raises CharSent for callers that
    ''' listen.
    ''' </summary>
    Public Sub CWX_CharSentEventHandler(ByVal i As Integer) Handles MyCWX.CharSent
        SentCharacterIndex = i
        CharacterSent = True
        RaiseEvent CharSent(i)
    End Sub

    ''' <summary>
    ''' Setting AddedMemory releases the wait in AddMemory. MemoryAdded fires before
    ''' MemoryListChanged, whose args carry Added = True.
    ''' </summary>
    Public Sub RADIO_MemoryAdded(ByVal m As Memory) Handles MyRadio.MemoryAdded
        Dim args As MemoryListChangedEventArgs
        AddedMemory = m.Index
        RaiseEvent MemoryAdded(m)
        args = New MemoryListChangedEventArgs()
        args.Mem = m
        args.Added = True
        RaiseEvent MemoryListChanged(Me, args)
    End Sub

    ''' <summary>
    ''' RemovedMemory and the flag are set before either event fires, so RemoveMemory sees the flag
    ''' even if a handler runs long.
    ''' </summary>
    Public Sub RADIO_MemoryRemoved(ByVal m As Memory) Handles MyRadio.MemoryRemoved
        Dim args As MemoryListChangedEventArgs
        RemovedMemory = m
        _memoryremoved = True
        RaiseEvent MemoryRemoved(m)
        args = New MemoryListChangedEventArgs()
        args.Mem = m
        args.Added = False
        RaiseEvent MemoryListChanged(Me, args)
    End Sub

    ''' <summary>
    ''' AddedSlice and the flag serve pollers; SliceAdded then SliceListChanged serve listeners.
    ''' </summary>
    Public Sub RADIO_SliceAdded(ByVal slc As Slice) Handles MyRadio.SliceAdded
        AddedSlice = slc
        ListOfSlicesChanged = True
        RaiseEvent SliceAdded(slc)
        RaiseEvent SliceListChanged()
    End Sub

    Public Sub RADIO_SliceRemoved(ByVal slc As Slice) Handles MyRadio.SliceRemoved
        RemovedSlice = slc
        ListOfSlicesChanged = True
        RaiseEvent SliceRemoved(slc)
        RaiseEvent SliceListChanged()
    End Sub

    ''' <summary>
    ''' Samples are averaged only while transmitting, which matches the SWR getter returning 0 when
    ''' receive is active.
    ''' </summary>
    Public Sub RADIO_SWRDataReady(ByVal lclSWR As Single) Handles MyRadio.SWRDataReady
        If MyRadio.Mox Then
            SWR = lclSWR
        End If
    End Sub

    Public Sub RADIO_PATempDataReady(ByVal lclTemp As Single) Handles MyRadio.PATempDataReady
        Temperature = lclTemp
    End Sub

    Public Sub RADIO_VoltsDataReady(ByVal lclVolts As Single) Handles MyRadio.VoltsDataReady
        Volts = lclVolts
    End Sub

    Public Sub SLICE_SMeterDataReady(ByVal lclSMeter As Single) Handles MySlice.SMeterDataReady
        SMeter = lclSMeter
    End Sub

    ''' <summary>
    ''' Sets Cancel for the constructor's loops, then closes the form.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Abort is neither None nor Retry, so the no-radios wait ends and no retry is made.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        DialogResult = DialogResult.Abort
    End Sub

    ''' <summary>
    ''' Hides rather than closes. During ShowDialog, setting DialogResult alone ends the modal loop;
    ''' in the constructor, the loop sees OK.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        SelectedRadio = lstRadios.SelectedIndex
        DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    ''' <summary>
    ''' The no-radios wait sees Retry and the constructor scans again.
    ''' </summary>
    Private Sub btnRetry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRetry.Click
        DialogResult = DialogResult.Retry
    End Sub

    ''' <summary>
    ''' Keeps SelectedRadio equal to the list selection, which enables btnConnect in the
    ''' constructor's loop.
    ''' </summary>
    Private Sub lstRadios_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstRadios.SelectedIndexChanged
        SelectedRadio = lstRadios.SelectedIndex
    End Sub

    ''' <summary>
    ''' Runs on the form's timer. It re-enables itself only at the end, so a slow tick (a reconnect
    ''' window or a modal pick) cannot overlap the next one, and fatal exits leave the timer
    ''' stopped.
    ''' </summary>
    Private Sub tmrSSDR_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSSDR.Tick
        tmrSSDR.Enabled = False

        ' --- Check radio RadioList for changes ---
        ' --- If radio list changed, update form displayed (if visible) ---
        If RadioListChanged And Me.Visible Then
            Me.Refresh()
            RadioListChanged = False
        End If

        ' Skipped while ConnectToRadio is running so two connects are not started at once.
        If Not ConnectionInProgress Then

            ' MyRadio can be Nothing after CheckRadioConnection found it disconnected. With a
            ' known index the same list entry is taken again; with none the user is asked.
            If IsNothing(MyRadio) Then
                If ConnectedRadioIndex = -1 Then
                    ' Items are appended with AddRange; nothing here clears the list first.
                    lstRadios.Items.AddRange(ListOfRadios.ToArray)
                    DisplayMode = DisplayModes.Connect
                    ' Blocks until btnConnect or btnCancel sets DialogResult.
                    ShowDialog()
                    If SelectedRadio = -1 Or DialogResult = Windows.Forms.DialogResult.Cancel Then
                        Dim args As New FatalErrorEventArgs()
                        args.Message = "No radios selected!"
                        RaiseEvent FatalError(Me, args)
                        Me.Close()
                        Exit Sub
                    End If
                Else
                    MyRadio = API.RadioList(ConnectedRadioIndex)
                End If
            End If
            ' Calls Connect repeatedly until it reports connected or TimeOut seconds pass.
            ' Example: TimeOut 17 gives a window of 17 s before "Connection To radio lost!" is
            ' raised.
            If Not MyRadio.Connected Then
                Dim connectend As DateTime = Now.Add(New TimeSpan(0, 0, CInt(TimeOut)))
                Do While Now < connectend And Not MyRadio.Connected
                    MyRadio.Connect(Nothing)
                Loop
                If Not MyRadio.Connected Then
                    tmrSSDR.Enabled = False
                    Dim args As New FatalErrorEventArgs()
                    args.Message = "Connection To radio lost!"
                    RaiseEvent FatalError(Me, args)
                    Me.Close()
                    Exit Sub
                End If
            End If
        End If

        ' Repeats the reconnect check for a MyRadio that was already present when the tick began.
        If Not ConnectionInProgress Then
            If Not IsNothing(MyRadio) Then
                If Not MyRadio.Connected Then
                    Dim connectend As DateTime = Now.Add(New TimeSpan(0, 0, CInt(TimeOut)))
                    Do While Now < connectend And Not MyRadio.Connected
                        MyRadio.Connect(Nothing)
                    Loop
                    If Not MyRadio.Connected Then
                        tmrSSDR.Enabled = False
                        Dim args As New FatalErrorEventArgs()
                        args.Message = "Connection To radio lost!"
                        RaiseEvent FatalError(Me, args)
                        Me.Close()
                        Exit Sub
                    End If

                End If
            End If
        End If

        ' Client checks run only while some SmartSDR process is listed; otherwise the binding is
        ' cleared so that a later tick rebinds.
        If ClientIsRunning() Then

            ' --- Bind to SmartSDR Client ---
            Dim strMsg As String = ""

            ' Needs a parsed version; while it is Nothing, both binding and band tracking wait for
            ' a later tick.
            If Not IsNothing(CurrentVersion(strMsg)) Then
                If CanBindToClient Then
                    If BindingRequired Then
                        If Not IsNothing(MyRadio) Then
                            ' Binds only when nothing is bound yet, so a bound client is not
                            ' re-selected on each tick.
                            If IsNothing(MyRadio.BoundClientID) Then
                                strMsg = ""
                                BindToClient(strMsg)
                            End If
                        End If
                    End If
                End If

                ' --- Check for change in band assigned to transmit slice ---
                If MyRadio.Connected And Not IsNothing(TransmitSlice) Then
                    ' Compares labels, not frequencies, so moving within a band raises nothing,
                    ' while a move from "20m" to "40m" raises the event once and updates
                    ' PrevTXBand.
                    If Not TransmitSliceBand = PrevTXBand Then
                        PrevTXBand = TransmitSliceBand
                        OnTransmitSliceBandChanged(TXSliceName, PrevTXBand)
                    End If
                End If
            End If
        Else
            ' Forgets the bound client so the bind block above runs again when the process
            ' returns.
            MyClient = Nothing
            MyRadio.BoundClientID = Nothing
        End If

        tmrSSDR.Enabled = True
    End Sub

    ''' <summary>
    ''' Asks the radio for a new memory, waits up to 5 s (100 ms steps, pumping messages) for
    ''' RADIO_MemoryAdded to report its index, then copies _source into it. A timeout leaves
    ''' AddedMemory at -1, and CopyMemoryProperties then fails with "Invalid index.".
    ''' </summary>
    Public Function AddMemory(ByRef _source As MemoryData, Optional ByRef ErrMsg As String = "") As Boolean
        Dim blnAdded As Boolean = False
        Try
            Dim strErr As String = ""
            MyRadio.RequestMemory()
            Dim t As DateTime = Now + New TimeSpan(0, 0, 5)
            Do
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Loop Until AddedMemory >= 0 Or Now > t
            If Not CopyMemoryProperties(_source, AddedMemory, strErr) Then Throw New ApplicationException(strErr)
            ' Success is judged by the radio's memory list being non-empty after the copy.
            blnAdded = MyRadio.MemoryList.Count > 0
        Catch ex As Exception
            ErrMsg = ex.Message
            blnAdded = False
        Finally
            ' Always reset, so the next call waits for a fresh announcement and not a stale index.
            AddedMemory = -1
        End Try
        Return blnAdded
    End Function

    ''' <summary>
    ''' Waits up to 10 s for any GUI client, then up to 10 s per client for its ClientID, and binds
    ''' to the first client whose Program starts with "SmartSDR". If none matches, the loop ends
    ''' without binding and True is still returned.
    ''' </summary>
    Public Function BindToClient(Optional ByRef ErrMsg As String = "") As Boolean

        Try
            Dim tEnd As DateTime = DateAdd(DateInterval.Second, 10, Now)
            Do While MyRadio.GuiClients.Count = 0 And Now < tEnd
                Application.DoEvents()
            Loop
            If MyRadio.GuiClients.Count = 0 Then Throw New ApplicationException("No clients found.")
            For Each c As GUIClient In MyRadio.GuiClients
                tEnd = DateAdd(DateInterval.Second, 10, Now)
                Do While IsNothing(c.ClientID) And Now < tEnd
                    Application.DoEvents()
                Loop
                ' One client that never reports an ID aborts the whole bind, even if a later
                ' client would match.
                If IsNothing(c.ClientID) Then Throw New ApplicationException("ClientID Is null.")
                If c.Program.StartsWith("SmartSDR") Then
                    MyClient = c
                    MyRadio.BoundClientID = MyClient.ClientID
                    Exit For
                End If
            Next
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            ' Any failure leaves the radio unbound, so the timer can try again.
            MyClient = Nothing
            MyRadio.BoundClientID = Nothing
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns True while ConnectToRadio is running. It also sets MyRadio to Nothing when the radio
    ''' has dropped, which unhooks its events and lets the next tick reselect it by
    ''' ConnectedRadioIndex.
    ''' </summary>
    Public Function CheckRadioConnection(Optional ByRef strMsg As String = "") As Boolean
        Try
            If ConnectionInProgress Then
                strMsg = "Connection In progress."
                Return True
            End If
            If IsNothing(MyRadio) Then
                strMsg = "No current radio!"
                Return False
            End If

            If Not MyRadio.Connected Then
                MyRadio = Nothing
                strMsg = "Radio Not connected!"
                Return False
            End If

            strMsg = "RADIO:  " & MyRadio.Serial
            Return True
        Catch ex As Exception
            strMsg = "Error checking radio connection -- " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Collects all indices first and removes afterwards, so the removals do not change the list
    ''' being walked. Each removal is sent without waiting for RADIO_MemoryRemoved.
    ''' </summary>
    Public Function ClearMemories(Optional ByRef ErrMsg As String = "") As Boolean
        Dim mList As ArrayList
        Dim M As Memory
        Try
            mList = New ArrayList()
            For Each mem As Memory In MyRadio.MemoryList
                mList.Add(mem.Index)
            Next
            For Each i As Object In mList
                M = MyRadio.FindMemoryByIndex(i)
                M.Remove()
            Next
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the whole process list on every call, and the timer calls it on each tick.
    ''' </summary>
    Public Function ClientIsRunning() As Boolean
        Dim plist() As Process = Process.GetProcesses
        For Each p As Process In plist
            ' Any process whose name starts with "SmartSDR" counts as the client running. One
            ' that has exited since the list was taken has no name left to read, and is skipped.
            Try
                If p.ProcessName Like "SmartSDR*" Then
                    Return True
                End If
            Catch ex As InvalidOperationException
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' The result is returned through the function name. ConnectionInProgress brackets the attempt
    ''' and is cleared on both success and failure.
    ''' </summary>
    Public Function ConnectToRadio(ByVal Index As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        ConnectToRadio = False
        ConnectionInProgress = True

        Try
            If Not SelectRadio(Index, ErrMsg) Then Throw New Exception(ErrMsg)
            If Not MyRadio.Connect(Nothing) Then Throw New Exception("Connection failed.")
            ConnectToRadio = True
        Catch ex As Exception
            ErrMsg = ex.Message
            ConnectToRadio = False
        End Try

        ConnectionInProgress = False

    End Function

    ''' <summary>
    ''' Splits the radio's Versions text on "#", takes the first piece matching "SmartSDR*", and
    ''' parses what follows its first "=". Example: a piece "SmartSDR=3.1.8" gives Version 3.1.8.
    ''' Returns Nothing, with ErrMsg set, when there is no connection, no such piece, or the parse
    ''' fails.
    ''' </summary>
    Public Function CurrentVersion(Optional ByRef ErrMsg As String = "") As Version
        ' --- Get current version of SmartSDR ---
        Try
            If IsNothing(MyRadio) Then
                Throw New ApplicationException("ERROR:  No Radio Connected.")
            ElseIf Not MyRadio.Connected Then
                Throw New ApplicationException("ERROR:  No Radio Connected.")
            End If

            Dim strInfo() As String = Split(MyRadio.Versions, "#")

            For i As Integer = 0 To strInfo.Length - 1
                If strInfo(i) Like "SmartSDR*" Then
                    Dim lstInfo() As String = Split(strInfo(i), "=")
                    ' A matching piece with no "=" cannot carry a version.
                    If lstInfo.Length < 2 Then Throw New ApplicationException("ERROR:  Invalid Version String.")
                    Return New Version(lstInfo(1))
                End If
            Next

            ErrMsg = "ERROR:  No version data found."
            Return Nothing

        Catch ex As Exception
            ErrMsg = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function CWX_GetMacro(ByVal intIndex As Integer, ByRef strMacro As String) As Boolean
        Return MyCWX.GetMacro(intIndex, strMacro)
    End Function

    ''' <summary>
    ''' intIndex and strMacro are not read; the frequency comes from MyCWX alone.
    ''' </summary>
    Public Function CWX_GetTXFrequency(ByVal intIndex As Integer, ByRef strMacro As String) As Double
        Return MyCWX.getTXFrequency()
    End Function

    Public Function CWX_Send(ByVal strText As String) As Integer
        Return MyCWX.Send(strText)
    End Function

    Public Function CWX_Send(ByVal strText As String, ByVal block As Integer) As Integer
        Return MyCWX.Send(strText, block)
    End Function

    Public Function CWX_SendMacro(ByVal intIndex As Integer) As Integer
        Return MyCWX.SendMacro(intIndex)
    End Function

    Public Function CWX_SetMacro(ByVal intIndex As Integer, ByVal strMacro As String) As Boolean
        Return MyCWX.SetMacro(intIndex, strMacro)
    End Function

    ''' <summary>
    ''' Frequency is in MHz, and the first matching Case wins. Example: 14.074 gives "20m", 2.5
    ''' matches no band range and gives "WWV", and 6.0 gives "GEN". When Mode is given, the band
    ''' table is skipped entirely and only the 60 m channel test decides.
    ''' </summary>
    Public Function FrequencyToBand(ByVal Frequency As Double, Optional ByVal Mode As String = Nothing) As String
        If IsNothing(Mode) Then
            Select Case Frequency
                Case 0.1357 To 0.1378
                    Return BAND_2200m
                Case 0.472 To 0.479
                    Return BAND_630m
                Case 1.8 To 2
                    Return BAND_160m
                Case 3.5 To 4
                    Return BAND_80m
                Case 5.3305 To 5.405
                    Return BAND_60m
                Case 7 To 7.3
                    Return BAND_40m
                Case 10.1 To 10.15
                    Return BAND_30m
                Case 14 To 14.35
                    Return BAND_20m
                Case 18.068 To 18.168
                    Return BAND_17m
                Case 21 To 21.45
                    Return BAND_15m
                Case 24.89 To 24.99
                    Return BAND_12m
                Case 28 To 29.7
                    Return BAND_10m
                Case 50 To 54
                    Return BAND_6m
                Case 69.9 To 70.5
                    Return BAND_4m
                Case 144 To 148
                    Return BAND_2m
                ' The WWV values must equal the frequency exactly; 10 falls below the 30 m range
                ' and 5 below the 60 m range, so both reach this case.
                Case 2.5, 5, 10, 15, 20
                    Return "WWV"
                Case Else
                    Return BAND_Gen
            End Select
        Else
            ' With a mode, everything that is not an exact 60 m channel is "GEN", even in-band
            ' frequencies such as 14.074.
            If Is60m(Frequency, Mode) Then
                Return BAND_60m
            Else
                Return BAND_Gen
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike TransmitSlice, this does not fall back to IsTransmitSlice. On failure both ByRef
    ''' outputs are cleared and ErrMsg holds a two-line message for the user.
    ''' </summary>
    Public Function GetTXSlice(ByRef TXslice As Slice, ByRef Band As String, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            If MyRadio.SliceList.Count = 0 Then
                Throw New Exception("No slices found!" & vbCrLf & _
                        "Add a slice receiver on the SmartSDR client.")
            End If
            TXslice = MyRadio.TransmitSlice
            If IsNothing(TXslice) Then
                Throw New Exception("No transmit slice found!" & vbCrLf & _
                        "Select a transmit slice on the SmartSDR client.")
            End If
            Band = FrequencyToBand(TXslice.Freq)
            Return True
        Catch ex As Exception
            TXslice = Nothing
            Band = ""
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On failure ActiveSlice is set to Nothing and ErrMsg tells the user to pick a slice in the
    ''' client.
    ''' </summary>
    Public Function GetActiveSlice(ByRef ActiveSlice As Slice, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            If IsNothing(MyRadio.ActiveSlice) Then
                Throw New Exception("No active slice found!" & vbCrLf & _
                        "Select a slice on the SmartSDR client.")
            End If
            ActiveSlice = MyRadio.ActiveSlice
            Return True
        Catch ex As Exception
            ActiveSlice = Nothing
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches exact Double values against the channel tables: CW uses the upper list and USB or
    ''' DIGU the lower, so 5.3305 is 60 m for USB but not for CW. Any other mode returns False.
    ''' </summary>
    Public Function Is60m(ByVal Frequency As Double, ByVal Mode As String) As Boolean
        Dim LowerUSBFreqs() As Double = {5.3305, 5.3465, 5.357, 5.3715, 5.4035}
        Dim UpperUSBFreqs() As Double = {5.332, 5.348, 5.3585, 5.373, 5.405}
        Select Case Mode
            Case MODE_CW
                Return UpperUSBFreqs.Contains(Frequency)
            Case MODE_USB, MODE_DIGU
                Return LowerUSBFreqs.Contains(Frequency)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Unknown strings, including OFFSET_SIMPLEX itself, map to Simplex.
    ''' </summary>
    Public Shared Function OffsetDirectionFromString(ByVal Direction As String) As Flex.Smoothlake.FlexLib.FMTXOffsetDirection
        Select Case Direction
            Case OFFSET_DOWN
                Return Flex.Smoothlake.FlexLib.FMTXOffsetDirection.Down
            Case OFFSET_UP
                Return Flex.Smoothlake.FlexLib.FMTXOffsetDirection.Up
            Case Else
                Return Flex.Smoothlake.FlexLib.FMTXOffsetDirection.Simplex
        End Select
    End Function

    ''' <summary>
    ''' Any direction other than Down or Up returns OFFSET_SIMPLEX.
    ''' </summary>
    Public Shared Function OffsetDirectionToString(ByVal Direction As Flex.Smoothlake.FlexLib.FMTXOffsetDirection) As String
        Select Case Direction
            Case Flex.Smoothlake.FlexLib.FMTXOffsetDirection.Down
                Return OFFSET_DOWN
            Case Flex.Smoothlake.FlexLib.FMTXOffsetDirection.Up
                Return OFFSET_UP
        End Select
        Return OFFSET_SIMPLEX
    End Function

    ''' <summary>
    ''' AndAlso stops before reading Connected when MyRadio is Nothing.
    ''' </summary>
    Public Function RadioConnected() As Boolean
        Return (Not IsNothing(MyRadio)) AndAlso MyRadio.Connected
    End Function

    ''' <summary>
    ''' Sends the removal, then pumps messages for up to 1 s until RADIO_MemoryRemoved sets
    ''' _memoryremoved. The flag is cleared on every exit so the next call cannot see a stale True.
    ''' </summary>
    Public Function RemoveMemory(ByRef mem As Memory, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            mem.Remove()
            Dim tEnd As DateTime = DateAdd(DateInterval.Second, 1, Now)
            Do
                Application.DoEvents()
            Loop Until _memoryremoved Or Now > tEnd
            If Not _memoryremoved Then Throw New ApplicationException("TIMEOUT ERROR:  RemoveMemory function timed out!")
            _memoryremoved = False
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            _memoryremoved = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same handshake as the Memory overload, but i is a position in MyRadio.MemoryList, and an
    ''' out-of-range position throws and returns False.
    ''' </summary>
    Public Function RemoveMemory(ByRef i As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            Dim mem As Memory = MyRadio.MemoryList(i)
            mem.Remove()
            Dim tEnd As DateTime = DateAdd(DateInterval.Second, 1, Now)
            Do
                Application.DoEvents()
            Loop Until _memoryremoved Or Now > tEnd
            If Not _memoryremoved Then Throw New ApplicationException("TIMEOUT ERROR:  RemoveMemory function timed out!")
            _memoryremoved = False
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            _memoryremoved = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If Index is outside API.RadioList, the first assignment throws, so MyRadio,
    ''' ConnectedRadioIndex and MyCWX keep their old values.
    ''' </summary>
    Public Function SelectRadio(ByVal Index As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            MyRadio = API.RadioList(Index)
            ConnectedRadioIndex = Index
            ' MyCWX is taken from the radio just selected, so the CWX_ members follow the current
            ' radio.
            MyCWX = MyRadio.GetCWX()
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the slice whose letter matches (index + 65) and makes it MySlice, hooking its S-meter
    ''' events. A letter that matches nothing returns False and leaves MySlice unchanged; an
    ''' exception clears it.
    ''' </summary>
    Public Function SelectSlice(ByVal strSlice As Char, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            If IsNothing(MyRadio) Then
                Throw New Exception("No radio selected!")
            End If

            Dim strMsg As String = ""
            CheckRadioConnection(strMsg)

            If IsNothing(strSlice) Then
                Throw New Exception("No slice specified!")
            End If

            If MyRadio.SliceList.Count = 0 Then
                Throw New Exception("No slices foundd!")
            End If

            For Each slc As Slice In MyRadio.SliceList
                If strSlice = Chr(slc.Index + 65) Then
                    MySlice = slc
                    Return True
                End If
            Next
            ' Example: 'C' with only slices A and B gives "Slice 'C' not found!".
            ErrMsg = "Slice '" & strSlice & "' not found!"
            Return False
        Catch ex As Exception
            MySlice = Nothing
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches slc.Index, not the list position, so slice index 3 is found even if it is the second
    ''' entry in SliceList.
    ''' </summary>
    Public Function SelectSlice(ByVal intSlice As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            If IsNothing(MyRadio) Then
                Throw New Exception("No radio selected!")
            End If

            Dim strMsg As String = ""
            CheckRadioConnection(strMsg)

            If IsNothing(intSlice) Then
                Throw New Exception("No slice specified!")
            End If

            If MyRadio.SliceList.Count = 0 Then
                Throw New Exception("No slices foundd!")
            End If

            For Each slc As Slice In MyRadio.SliceList
                If intSlice = slc.Index Then
                    MySlice = slc
                    Return True
                End If
            Next
            ErrMsg = "Slice '" & intSlice.ToString & "' not found!"
            Return False
        Catch ex As Exception
            MySlice = Nothing
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any string other than TONE_TX gives Off.
    ''' </summary>
    Public Shared Function ToneModeFromString(ByVal Mode As String) As Flex.Smoothlake.FlexLib.FMToneMode
        Select Case Mode
            Case TONE_TX
                Return Flex.Smoothlake.FlexLib.FMToneMode.CTCSS_TX
            Case Else
                Return Flex.Smoothlake.FlexLib.FMToneMode.Off
        End Select
    End Function

    ''' <summary>
    ''' Any mode other than CTCSS_TX is reported as TONE_OFF.
    ''' </summary>
    Public Shared Function ToneModeToString(ByVal Mode As Flex.Smoothlake.FlexLib.FMToneMode) As String
        Select Case Mode
            Case Flex.Smoothlake.FlexLib.FMToneMode.CTCSS_TX
                Return TONE_TX
            Case Else
                Return TONE_OFF
        End Select
    End Function

    Public Sub CWX_ClearBuffer()
        MyCWX.ClearBuffer()
    End Sub

    Public Sub CWX_Erase(ByVal NrChar As Integer)
        MyCWX.Erase(NrChar)
    End Sub

    Public Sub OnCharSent(ByVal CharacterIndex As Integer)
        RaiseEvent CharSent(CharacterIndex)
    End Sub

    Protected Overridable Sub OnFatalError(ByVal e As FatalErrorEventArgs)
        RaiseEvent FatalError(Me, e)
    End Sub

    Public Sub OnMemoryAdded(ByRef m As Memory)
        RaiseEvent MemoryAdded(m)
    End Sub

    ''' <summary>
    ''' The args are new and empty, so handlers get no Mem and Added is left at its default.
    ''' </summary>
    Public Sub OnMemoryListChanged()
        RaiseEvent MemoryListChanged(Me, New MemoryListChangedEventArgs())
    End Sub

    Public Sub OnMemoryRemoved(ByRef m As Memory)
        RaiseEvent MemoryRemoved(m)
    End Sub

    Public Sub OnTXBandSettingsAdded(ByRef txbs As TxBandSettings)
        RaiseEvent TXBandSettingsAdded(txbs)
    End Sub

    Public Sub OnTXBandSettingsRemoved(ByRef txbs As TxBandSettings)
        RaiseEvent TXBandSettingsRemoved(txbs)
    End Sub

    Public Sub OnRADIO_TXBandSettingsAdded(ByRef txbs As TxBandSettings)
        RaiseEvent TXBandSettingsAdded(txbs)
    End Sub

    Public Sub OnRADIO_TXBandSettingsRemoved(ByRef txbs As TxBandSettings)
        RaiseEvent TXBandSettingsRemoved(txbs)
    End Sub

    Public Sub OnSliceAdded(ByVal slc As Slice)
        RaiseEvent SliceAdded(slc)
    End Sub

    Public Sub OnSliceListChanged()
        RaiseEvent SliceListChanged()
    End Sub

    Public Sub OnSliceRemoved(ByVal slc As Slice)
        RaiseEvent SliceRemoved(slc)
    End Sub

    ''' <summary>
    ''' Slice is the letter from TXSliceName and Band is the FrequencyToBand label.
    ''' </summary>
    Public Sub OnTransmitSliceBandChanged(ByVal Slice As String, ByVal Band As String)
        RaiseEvent TransmitSliceBandChanged(Me, New TransmitSliceBandChangedEventArgs With {.Slice = Slice, .Band = Band})
    End Sub

    ''' <summary>
    ''' Fills _source fields that are Nothing with defaults and then copies every field onto the
    ''' radio's memory at _index. A negative index (AddMemory's timeout) or an index with no memory
    ''' fails before anything is written.
    ''' </summary>
    Private Function CopyMemoryProperties(ByVal _source As MemoryData, ByRef _index As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            If _index < 0 Then Throw New ApplicationException("Invalid index.")
            Dim _Destination As Memory = MyRadio.FindMemoryByIndex(_index)
            If IsNothing(_Destination) Then Throw New ApplicationException("Destination is NULL")
            If IsNothing(_source.Owner) Then _source.Owner = ""
            If IsNothing(_source.Group) Then _source.Group = ""
            If IsNothing(_source.Frequency) Then _source.Frequency = 14100000
            If IsNothing(_source.Name) Then _source.Name = ""
            If IsNothing(_source.Mode) Then _source.Mode = ""
            If IsNothing(_source.TuneStep) Then _source.TuneStep = 100
            If IsNothing(_source.OffsetDirection) Then _source.OffsetDirection = Flex.Smoothlake.FlexLib.FMTXOffsetDirection.Simplex
            If IsNothing(_source.RepeaterOffset) Then _source.RepeaterOffset = 600000
            If IsNothing(_source.ToneMode) Then _source.ToneMode = Flex.Smoothlake.FlexLib.FMToneMode.Off
            If IsNothing(_source.ToneValue) Then _source.ToneValue = ""
            If IsNothing(_source.SquelchOn) Then _source.SquelchOn = False
            If IsNothing(_source.SquelchLevel) Then _source.SquelchLevel = 0
            If IsNothing(_source.RXFilterLow) Then _source.RXFilterLow = 100
            If IsNothing(_source.RXFilterHigh) Then _source.RXFilterHigh = 2900

            If IsNothing(_source.RTTYMark) Then _source.RTTYMark = 2125
            If IsNothing(_source.RTTYShift) Then _source.RTTYShift = 170
            If IsNothing(_source.DIGLOffset) Then _source.DIGLOffset = 1500
            If IsNothing(_source.DIGUOffset) Then _source.DIGUOffset = 1500

            ' Fields are written one by one, in the order listed.
            _Destination.Owner = _source.Owner
            _Destination.Group = _source.Group
            _Destination.Freq = _source.Frequency
            _Destination.Name = _source.Name
            _Destination.Mode = _source.Mode
            _Destination.Step = _source.TuneStep
            _Destination.OffsetDirection = _source.OffsetDirection
            _Destination.RepeaterOffset = _source.RepeaterOffset
            _Destination.ToneMode = _source.ToneMode
            _Destination.ToneValue = _source.ToneValue
            _Destination.SquelchOn = _source.SquelchOn
            _Destination.SquelchLevel = _source.SquelchLevel
            _Destination.RXFilterLow = _source.RXFilterLow
            _Destination.RXFilterHigh = _source.RXFilterHigh
            _Destination.RTTYMark = _source.RTTYMark
            _Destination.RTTYShift = _source.RTTYShift
            _Destination.DIGLOffset = _source.DIGLOffset
            _Destination.DIGUOffset = _source.DIGUOffset
            Return True
        Catch ex As Exception
            ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CInt rounds the milliseconds, so 0.01 gives 10 ms. With _events False the loop keeps
    ''' checking the clock without pumping messages, so the form stops responding for that time.
    ''' </summary>
    Private Sub Delay(ByVal dt As Single, ByVal _events As Boolean)
        '--- replacement for "Sleep" function.
        '--- dt represents the delay in seconds (e.g. 0.001 = 1ms)

        ' --- Dimension variables ---
        Dim t As DateTime = Now + New TimeSpan(0, 0, 0, 0, CInt(dt * 1000))
        ' --- Execute delay loop ---
        Do While DateTime.Compare(Now, t) < 0
            If _events Then Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Returns the first RadioList index with an exactly equal serial, or -1 when the list is empty
    ''' or nothing matches.
    ''' </summary>
    Private Function FindRadioBySerialNumber(ByVal strSerNr As String) As Integer
        ' --- Find radio with specified serial number on the network ---

        If API.RadioList.Count = 0 Then Return -1

        For i As Integer = 0 To API.RadioList.Count - 1
            If API.RadioList(i).Serial = strSerNr Then Return i
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Scales the logo to 100 pixels high with its aspect ratio kept, then widths the title and
    ''' version panels to fill the rest of pnlConnect with a 16-pixel right margin.
    ''' </summary>
    Private Sub FormatConnectPanel(ByVal ProgramLogo As Image, ByVal ProgramName As String, ByVal ProgramVersion As String)
        ' --- Size logo image to 100 pixels high and correct aspect ratio ---
        ' --- Place image at 16, 16 on panel ---
        ' --- Place program name and version beside the logo ---

        Dim PicHeight As Integer
        Dim PicWidth As Integer
        Dim PicDisplayHeight As Integer
        Dim PicDisplayWidth As Integer
        PicHeight = ProgramLogo.Height
        PicWidth = ProgramLogo.Width
        PicDisplayHeight = 100
        ' Example: a 200 × 50 logo gives 200 × (100 / 50) = 400 pixels wide at 100 high.
        PicDisplayWidth = CInt(PicWidth * (PicDisplayHeight / PicHeight))

        picLogo.Size = New System.Drawing.Size(PicDisplayWidth, PicDisplayHeight)
        picLogo.Location = New System.Drawing.Point(16, 16)
        picLogo.Image = ProgramLogo

        pnlTitle.Location = New System.Drawing.Point(picLogo.Right + 6, 16)
        pnlTitle.Width = pnlConnect.ClientSize.Width - pnlTitle.Left - 16
        lblTitle.Width = pnlTitle.Width - 12
        lblTitle.Text = ProgramName

        pnlVersion.Location = New System.Drawing.Point(picLogo.Right + 6, 80)
        pnlVersion.Width = pnlConnect.Width - pnlVersion.Left - 16
        lblVersion.Width = pnlVersion.Width - 12
        lblVersion.Text = ProgramVersion

        pnlConnect.Location = New System.Drawing.Point(0, 0)
    End Sub

    ''' <summary>
    ''' _timeout is in seconds, and each step waits about 10 ms while pumping messages so radios can
    ''' be discovered. Example: 17 gives 1700 as the progress bar maximum and 1701 steps, for 0 to
    ''' 1700 inclusive. Returns an index as soon as one qualifies, or -1 after the last step.
    ''' </summary>
    Private Function ScanRadios(ByVal _timeout As Integer, Optional ByVal _auto As Boolean = False, Optional ByVal _sn As String = "") As Integer
        Dim TN As Integer
        Dim intTimeOut As Integer = _timeout * 100

        pbLooking.Maximum = intTimeOut
        pbLooking.Value = 0

        For TN = 0 To intTimeOut
            pbLooking.Value = TN
            pbLooking.Refresh()
            ' With auto-connect on and no serial number given, the first radio in the list is taken
            ' as soon as any appears.
            If _auto And String.IsNullOrEmpty(_sn) Then
                If API.RadioList.Count > 0 Then
                    Return 0
                End If
            End If
            ' A serial number takes priority over auto-connect: with one set, only that radio is
            ' accepted.
            If Not String.IsNullOrEmpty(_sn) Then
                Dim radio_idx As Integer = FindRadioBySerialNumber(_sn)
                If Not radio_idx = -1 Then Return radio_idx
            End If
            Delay(0.01, True)
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Keeps only digits and dots, so "v2.7.6" becomes "2.7.6". Version throws if fewer than two
    ''' parts remain, as with "3".
    ''' </summary>
    Private Function ParseVersion(ByVal _version As String) As Version
        Dim x As String = ""
        Dim j As String

        For i As Integer = 1 To _version.Length
            j = Mid(_version, i, 1)
            If IsNumeric(j) Or j = "." Then x += j
        Next

        Return New Version(x)
    End Function

    ''' <summary>
    ''' Packs major, minor and build into base-100 places, so 2.7.6 becomes 2 × 10000 + 7 × 100 + 6
    ''' = 20706.
    ''' </summary>
    Private Function VersionToInteger(ByVal _ver As Version) As Integer
        Return _ver.Major * 10000 + _ver.Minor * 100 + _ver.Build
    End Function

End Class
