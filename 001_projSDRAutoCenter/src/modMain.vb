Imports Flex.Smoothlake.FlexLib

''' <summary>
''' The program's start: connects to a radio through SSDRlib, then keeps the radio's panadapter
''' centred on the active slice and shows the values in the Debug Data window.
''' </summary>
Module modMain
    Friend WithEvents MySDR As SSDRlib
    Friend WithEvents tmrCenter As New Timer With {.Interval = 200}
    Friend DebugWindow As frmDebug
    Friend LastFrequency As Double = 0

    Sub Main()
        Application.EnableVisualStyles()
        MyInfo = New ProgramInformation With {
            .Name = Application.ProductName,
            .Version = GetProgramVersion(),
            .ReleaseDate = IO.File.GetLastWriteTime(Application.ExecutablePath),
            .DataPath = IO.Path.Combine(AppData(), Application.ProductName) & IO.Path.DirectorySeparatorChar}

        ' The logo art is missing, so the dialog shows a blank image in its place.
        MySDR = New SSDRlib(MyInfo.Name, MyInfo.Version, New Bitmap(100, 100))
        ' The constructor has run the whole connect dialog, and raised any FatalError of its own
        ' before this handler could be attached.
        If Not MySDR.RadioConnected() Then
            MsgBox("No radio connected!", MsgBoxStyle.Critical, MyInfo.Name)
            ExitProgram()
        End If

        DebugWindow = New frmDebug
        tmrCenter.Start()
        Application.Run(DebugWindow)
    End Sub

    Private Sub MySDR_FatalError(ByVal sender As Object, ByVal e As FatalErrorEventArgs) Handles MySDR.FatalError
        tmrCenter.Stop()
        MsgBox(e.Message, MsgBoxStyle.Critical, MyInfo.Name)
        ExitProgram()
    End Sub

    Private Sub tmrCenter_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrCenter.Tick
        CenterPanadapter(MySDR, DebugWindow)
    End Sub

    ''' <summary>
    ''' When the active slice has been tuned since the last look, and now lies outside the
    ''' panadapter, the panadapter is centred on it. The values go to the Debug Data window.
    ''' </summary>
    Friend Sub CenterPanadapter(ByVal SDR As SSDRlib, ByVal frm As frmDebug)
        ' A lost radio is left to SSDRlib's own timer, which reconnects it or gives up.
        If Not SDR.RadioConnected() Then Return
        Dim ActiveSlice As Slice = Nothing
        If Not SDR.GetActiveSlice(ActiveSlice) OrElse Not SDR.SelectSlice(ActiveSlice.Index) Then Return

        Dim Pan As Panadapter = SDR.MySlice.Panadapter
        Dim Frequency As Double = SDR.MySlice.Freq
        Dim HalfWidth As Double = Pan.Bandwidth / 2
        If Frequency <> LastFrequency AndAlso Math.Abs(Frequency - Pan.CenterFreq) > HalfWidth Then Pan.CenterFreq = Frequency

        frm.DebugData = "Slice Frequency = " & Format(Frequency, "0.000000") & " MHz" & vbLf &
                        "Last Frequency = " & Format(LastFrequency, "0.000000") & " MHz" & vbLf &
                        "Panadapter Center = " & Format(Pan.CenterFreq, "0.000000") & " MHz" & vbLf &
                        "Panadapter Low Limit = " & Format(Pan.CenterFreq - HalfWidth, "0.000000") & " MHz" & vbLf &
                        "Panadapter High Limit = " & Format(Pan.CenterFreq + HalfWidth, "0.000000") & " MHz" & vbLf &
                        "Mode = " & SDR.MySlice.DemodMode
        LastFrequency = Frequency
    End Sub
End Module
