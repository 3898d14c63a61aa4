' STAND-IN for the radio maker's client library (namespace Flex.Smoothlake.FlexLib), which no
' registry serves and which talks to a radio these machines don't have. Written from the calls
' that SSDRlib makes, it holds only those members. The radios on the "network" are read from the
' plain text file named by the environment variable FLEXLIB_RADIOS (README.md shows its lines),
' and the file is read again while the program runs: a radio left out of it is lost, one added is
' found, and a slice frequency changed in it is the user tuning that slice.
Imports System.Globalization
Imports System.Threading

Namespace Flex.Smoothlake.FlexLib

    Public Enum FMTXOffsetDirection
        Down
        Simplex
        Up
    End Enum

    Public Enum FMToneMode
        Off
        CTCSS_TX
    End Enum

    Public Class API
        Public Shared Property ProgramName As String = ""
        Public Shared Property IsGUI As Boolean = True

        Public Shared Event RadioAdded(ByVal r As Radio)
        Public Shared Event RadioRemoved(ByVal r As Radio)

        Private Shared _radioList As New List(Of Radio)
        Private Shared ReadOnly KnownRadios As New Dictionary(Of String, Radio)
        Private Shared ReadOnly FileLock As New Object
        Private Shared FileName As String
        Private Shared AppliedText As String
        Private Shared PendingText As String
        Private Shared Watcher As Thread

        ''' <summary>
        ''' The radios now in the file, in its order. A change replaces the list rather than
        ''' altering it, so a caller can go through the list it holds while the file is read again.
        ''' </summary>
        Public Shared ReadOnly Property RadioList As List(Of Radio)
            Get
                Return _radioList
            End Get
        End Property

        ''' <summary>
        ''' Starts discovery afresh from the file that FLEXLIB_RADIOS names, and keeps watching it.
        ''' </summary>
        Public Shared Sub Init()
            SyncLock FileLock
                FileName = Environment.GetEnvironmentVariable("FLEXLIB_RADIOS")
                KnownRadios.Clear()
                _radioList = New List(Of Radio)
                AppliedText = Nothing
                ReadRadioFile(True)
            End SyncLock
            If IsNothing(Watcher) Then
                Watcher = New Thread(AddressOf WatchRadioFile) With {.IsBackground = True}
                Watcher.Start()
            End If
        End Sub

        Private Shared Sub WatchRadioFile()
            Do
                Thread.Sleep(50)
                SyncLock FileLock
                    ReadRadioFile(False)
                End SyncLock
                For Each r As Radio In RadioList
                    If r.Connected Then r.SendMeterData()
                Next
            Loop
        End Sub

        ' A changed text is taken only once two reads in a row agree, so a file caught while it is
        ' being written is not mistaken for radios that left.
        Private Shared Sub ReadRadioFile(ByVal AtOnce As Boolean)
            Dim Text As String = ""
            Try
                If Not String.IsNullOrEmpty(FileName) AndAlso IO.File.Exists(FileName) Then Text = IO.File.ReadAllText(FileName)
            Catch ex As IO.IOException
                Return
            End Try
            If Text = AppliedText Then Return
            If Not AtOnce AndAlso Text <> PendingText Then
                PendingText = Text
                Return
            End If
            AppliedText = Text
            Try
                ApplyRadioFile(Text)
            Catch ex As Exception When TypeOf ex Is FormatException Or TypeOf ex Is IndexOutOfRangeException
                Console.Error.WriteLine("FlexLib stand-in: a line of " & FileName & " can't be read (" & ex.Message & ")")
            End Try
        End Sub

        Private Shared Sub ApplyRadioFile(ByVal Text As String)
            Dim Found As New List(Of Radio)
            Dim Lines As New Dictionary(Of Radio, List(Of String()))
            Dim r As Radio = Nothing
            For Each Line As String In Text.Split(ControlChars.Lf)
                Line = Line.Trim()
                Dim EqualPos As Integer = Line.IndexOf("="c)
                If Line.StartsWith("#") Or EqualPos < 0 Then Continue For
                Dim Key As String = Line.Substring(0, EqualPos).Trim().ToLowerInvariant()
                Dim Fields() As String = Line.Substring(EqualPos + 1).Split("|"c).Select(Function(f) f.Trim()).ToArray()
                If Key = "radio" Then
                    If Not KnownRadios.TryGetValue(Fields(3), r) Then
                        r = New Radio(Fields(3))
                        KnownRadios.Add(r.Serial, r)
                    End If
                    r.Model = Fields(0)
                    r.Callsign = Fields(1)
                    r.Nickname = Fields(2)
                    r.Versions = Fields(4)
                    Found.Add(r)
                    Lines(r) = New List(Of String())
                ElseIf Not IsNothing(r) Then
                    Lines(r).Add({Key}.Concat(Fields).ToArray())
                End If
            Next
            For Each fr As Radio In Found
                fr.ReadLines(Lines(fr))
            Next

            Dim Before As List(Of Radio) = _radioList
            _radioList = Found
            For Each gone As Radio In Before.Except(Found)
                gone.Disconnect()
                RaiseEvent RadioRemoved(gone)
            Next
            For Each added As Radio In Found.Except(Before)
                RaiseEvent RadioAdded(added)
            Next
        End Sub

        Friend Shared Function ToNumber(ByVal Text As String) As Double
            Return Double.Parse(Text, CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class Radio
        Public Event MemoryAdded(ByVal m As Memory)
        Public Event MemoryRemoved(ByVal m As Memory)
        Public Event SliceAdded(ByVal slc As Slice)
        Public Event SliceRemoved(ByVal slc As Slice)
        Public Event SWRDataReady(ByVal SWR As Single)
        Public Event PATempDataReady(ByVal Temperature As Single)
        Public Event VoltsDataReady(ByVal Volts As Single)

        Private _connected As Boolean = False
        Private ReadOnly _cwx As CWX
        Private MeterSWR, MeterVolts, MeterTemperature, MeterSMeter As Single

        Friend Sub New(ByVal SerialNumber As String)
            Serial = SerialNumber
            _cwx = New CWX(Me)
        End Sub

        Public Property Model As String
        Public Property Callsign As String
        Public Property Nickname As String
        Public ReadOnly Property Serial As String
        Public Property Versions As String
        Public Property SliceList As New List(Of Slice)
        Public Property ActiveSlice As Slice
        Public Property TransmitSlice As Slice
        Public Property MemoryList As New List(Of Memory)
        Public Property GuiClients As New List(Of GUIClient)
        Public Property BoundClientID As String
        Public Property RFPower As Integer
        Public Property TunePower As Integer
        Public Property TXTune As Boolean
        Public Property Mox As Boolean

        Public ReadOnly Property Connected As Boolean
            Get
                Return _connected
            End Get
        End Property

        ''' <summary>Connects when the radio is on the network, that is, in the file.</summary>
        Public Function Connect(ByVal Owner As Object) As Boolean
            ' In this stub, connecting only checks that this radio is in the current list, and
            ' Owner is ignored; FlexLib's Connect opens a network connection to the radio.
            _connected = API.RadioList.Contains(Me)
            Return _connected
        End Function

        Friend Sub Disconnect()
            _connected = False
        End Sub

        Public Function GetCWX() As CWX
            Return _cwx
        End Function

        Public Sub RequestMemory()
            Dim FreeIndex As Integer = 0
            Do While Not IsNothing(FindMemoryByIndex(FreeIndex))
                FreeIndex += 1
            Loop
            Dim m As New Memory(Me, FreeIndex)
            MemoryList = New List(Of Memory)(MemoryList) From {m}
            RaiseEvent MemoryAdded(m)
        End Sub

        Public Function FindMemoryByIndex(ByVal Index As Integer) As Memory
            Return MemoryList.FirstOrDefault(Function(m) m.Index = Index)
        End Function

        Friend Sub RemoveMemory(ByVal m As Memory)
            MemoryList = MemoryList.Where(Function(x) x IsNot m).ToList()
            RaiseEvent MemoryRemoved(m)
        End Sub

        ' Lines after the radio's own: "client = program | id", "slice = letter | MHz | mode |
        ' active tx | pan centre | bandwidth | min bandwidth | max bandwidth" and "meters = SWR |
        ' volts | PA temperature | S-meter". Each field list starts with the line's key.
        Friend Sub ReadLines(ByVal Lines As List(Of String()))
            Dim Clients As New List(Of GUIClient)
            Dim Slices As New List(Of Slice)
            Dim Active As Slice = Nothing
            Dim Transmit As Slice = Nothing
            For Each f As String() In Lines
                Select Case f(0)
                    Case "client"
                        Clients.Add(New GUIClient With {.Program = f(1), .ClientID = f(2)})
                    Case "meters"
                        MeterSWR = CSng(API.ToNumber(f(1)))
                        MeterVolts = CSng(API.ToNumber(f(2)))
                        MeterTemperature = CSng(API.ToNumber(f(3)))
                        MeterSMeter = CSng(API.ToNumber(f(4)))
                    Case "slice"
                        Dim Index As Integer = AscW(f(1).ToUpperInvariant()) - 65
                        Dim FileFreq As Double = API.ToNumber(f(2))
                        Dim slc As Slice = SliceList.FirstOrDefault(Function(s) s.Index = Index)
                        If IsNothing(slc) Then
                            slc = New Slice(Index, New Panadapter With {.CenterFreq = API.ToNumber(f(5)), .Bandwidth = API.ToNumber(f(6)), .MinBandwidth = API.ToNumber(f(7)), .MaxBandwidth = API.ToNumber(f(8))})
                        End If
                        ' Only a frequency changed in the file tunes the slice, so a read for another
                        ' change keeps what the program has tuned.
                        If FileFreq <> slc.FileFreq Then slc.Freq = FileFreq
                        slc.FileFreq = FileFreq
                        slc.DemodMode = f(3)
                        slc.IsTransmitSlice = f(4).Contains("tx")
                        If f(4).Contains("active") Then Active = slc
                        If slc.IsTransmitSlice Then Transmit = slc
                        Slices.Add(slc)
                End Select
            Next
            GuiClients = Clients
            Dim Before As List(Of Slice) = SliceList
            SliceList = Slices
            ActiveSlice = Active
            TransmitSlice = Transmit
            For Each gone As Slice In Before.Except(Slices)
                RaiseEvent SliceRemoved(gone)
            Next
            For Each added As Slice In Slices.Except(Before)
                RaiseEvent SliceAdded(added)
            Next
        End Sub

        ''' <summary>Meter readings, sent every few tens of milliseconds while connected.</summary>
        Friend Sub SendMeterData()
            If Mox Or TXTune Then
                RaiseEvent SWRDataReady(MeterSWR)
                RaiseEvent PATempDataReady(MeterTemperature)
                RaiseEvent VoltsDataReady(MeterVolts)
            End If
            For Each slc As Slice In SliceList
                slc.SendSMeter(MeterSMeter)
            Next
        End Sub
    End Class

    Public Class Slice
        Public Event SMeterDataReady(ByVal SMeter As Single)

        Friend FileFreq As Double = Double.NaN

        Friend Sub New(ByVal SliceIndex As Integer, ByVal Pan As Panadapter)
            Index = SliceIndex
            Panadapter = Pan
        End Sub

        Public ReadOnly Property Index As Integer
        ''' <summary>MHz.</summary>
        Public Property Freq As Double
        Public Property DemodMode As String
        Public Property IsTransmitSlice As Boolean
        Public ReadOnly Property Panadapter As Panadapter

        Friend Sub SendSMeter(ByVal Level As Single)
            RaiseEvent SMeterDataReady(Level)
        End Sub

        Public Overrides Function ToString() As String
            Return Freq.ToString("0.000000", CultureInfo.InvariantCulture) & " MHz " & DemodMode
        End Function
    End Class

    ''' <summary>Frequencies and bandwidths in MHz.</summary>
    Public Class Panadapter
        Public Property CenterFreq As Double
        Public Property Bandwidth As Double
        Public Property MinBandwidth As Double
        Public Property MaxBandwidth As Double
    End Class

    Public Class Memory
        Private ReadOnly MyRadio As Radio

        Friend Sub New(ByVal r As Radio, ByVal MemoryIndex As Integer)
            MyRadio = r
            Index = MemoryIndex
        End Sub

        Public ReadOnly Property Index As Integer
        Public Property Freq As Double
        Public Property Owner As String
        Public Property Group As String
        Public Property Name As String
        Public Property Mode As String
        Public Property [Step] As Integer
        Public Property OffsetDirection As FMTXOffsetDirection
        Public Property RepeaterOffset As Double
        Public Property ToneMode As FMToneMode
        Public Property ToneValue As String
        Public Property SquelchOn As Boolean
        Public Property SquelchLevel As Integer
        Public Property RXFilterLow As Integer
        Public Property RXFilterHigh As Integer
        Public Property RTTYMark As Integer
        Public Property RTTYShift As Integer
        Public Property DIGLOffset As Integer
        Public Property DIGUOffset As Integer

        Public Sub Remove()
            MyRadio.RemoveMemory(Me)
        End Sub
    End Class

    ''' <summary>
    ''' The CW keyer: text is queued and keyed one character at a time, each taking a fifth of a
    ''' word at Speed words a minute, and every character gets its own running index.
    ''' </summary>
    Public Class CWX
        Public Event CharSent(ByVal Index As Integer)

        Private ReadOnly MyRadio As Radio
        Private ReadOnly MacroList(11) As String
        Private ReadOnly Unsent As New List(Of KeyValuePair(Of Integer, Char))
        Private NextIndex As Integer = 0
        Private ReadOnly Keyer As Timer

        Friend Sub New(ByVal r As Radio)
            MyRadio = r
            For i As Integer = 0 To MacroList.Length - 1
                MacroList(i) = ""
            Next
            Keyer = New Timer(AddressOf KeyNextCharacter)
        End Sub

        Public Property Speed As Integer = 20
        Public Property Delay As Integer

        Public ReadOnly Property Macros As String()
            Get
                Return CType(MacroList.Clone(), String())
            End Get
        End Property

        Public Function GetMacro(ByVal Index As Integer, ByRef Macro As String) As Boolean
            If Index < 0 Or Index >= MacroList.Length Then Return False
            Macro = MacroList(Index)
            Return True
        End Function

        Public Function SetMacro(ByVal Index As Integer, ByVal Macro As String) As Boolean
            If Index < 0 Or Index >= MacroList.Length Then Return False
            MacroList(Index) = Macro
            Return True
        End Function

        Public Function SendMacro(ByVal Index As Integer) As Integer
            Dim Macro As String = ""
            If Not GetMacro(Index, Macro) Then Return -1
            Return Send(Macro)
        End Function

        ''' <summary>Queues the text and returns the index of its first character.</summary>
        Public Function Send(ByVal Text As String) As Integer
            SyncLock Unsent
                Dim First As Integer = NextIndex
                For Each c As Char In Text
                    Unsent.Add(New KeyValuePair(Of Integer, Char)(NextIndex, c))
                    NextIndex += 1
                Next
                If Unsent.Count = Text.Length And Text.Length > 0 Then Keyer.Change(CharacterTime, Timeout.Infinite)
                Return First
            End SyncLock
        End Function

        Public Function Send(ByVal Text As String, ByVal Block As Integer) As Integer
            Return Send(Text)
        End Function

        Public Sub ClearBuffer()
            SyncLock Unsent
                Unsent.Clear()
            End SyncLock
        End Sub

        ''' <summary>Drops the last NrChars characters not yet sent.</summary>
        Public Sub [Erase](ByVal NrChars As Integer)
            SyncLock Unsent
                Dim n As Integer = Math.Min(NrChars, Unsent.Count)
                Unsent.RemoveRange(Unsent.Count - n, n)
            End SyncLock
        End Sub

        Public Function getTXFrequency() As Double
            If IsNothing(MyRadio.TransmitSlice) Then Return 0
            Return MyRadio.TransmitSlice.Freq
        End Function

        Private ReadOnly Property CharacterTime As Integer
            Get
                Return 12000 \ Math.Max(Speed, 1)
            End Get
        End Property

        Private Sub KeyNextCharacter(ByVal State As Object)
            Dim Sent As Integer
            SyncLock Unsent
                If Unsent.Count = 0 Then Return
                Sent = Unsent(0).Key
                Unsent.RemoveAt(0)
                If Unsent.Count > 0 Then Keyer.Change(CharacterTime, Timeout.Infinite)
            End SyncLock
            RaiseEvent CharSent(Sent)
        End Sub
    End Class

    Public Class GUIClient
        Public Property Program As String
        Public Property ClientID As String
    End Class

    ''' <summary>
    ''' This class is empty in this stub, while FlexLib's TxBandSettings carries a band's transmit
    ''' settings.
    ''' </summary>
    Public Class TxBandSettings
    End Class

End Namespace
