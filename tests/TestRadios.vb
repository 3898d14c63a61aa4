Imports System.IO
Imports System.Threading
Imports Flex.Smoothlake.FlexLib

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in's radio file, and the waits a test needs while SSDRlib and the stand-in work.
''' </summary>
Friend Module TestRadios
    Friend Const Shack As String =
        "radio  = FLEX-6600 | W1AW | Shack | 1111 | SmartSDR=3.1.8#FPGA=1.2" & vbLf &
        "client = Maestro | 0x22" & vbLf &
        "client = SmartSDR-Win | 0x11" & vbLf &
        "slice  = A | 14.074 | USB | active | 14.1 | 0.2 | 0.005 | 14" & vbLf &
        "slice  = B | 7.030 | CW | tx | 7.05 | 0.1 | 0.005 | 14" & vbLf &
        "meters = 1.5 | 13.8 | 42 | -73" & vbLf
    Friend Const Portable As String =
        "radio  = FLEX-6400 | K1ABC | Portable | 2222 | SmartSDR=2.4.9" & vbLf &
        "slice  = A | 3.573 | DIGU | active tx | 3.6 | 0.1 | 0.005 | 7" & vbLf

    Private ReadOnly RadioFile As String = Path.Combine(Path.GetTempPath(), "flexlib-radios-" & Process.GetCurrentProcess().Id & ".txt")

    ''' <summary>Puts these radios on the stand-in's network.</summary>
    Friend Sub SetRadios(ByVal Text As String)
        Environment.SetEnvironmentVariable("FLEXLIB_RADIOS", RadioFile)
        File.WriteAllText(RadioFile, Text)
    End Sub

    ''' <summary>A new SSDRlib that connects the first radio on its own.</summary>
    Friend Function ConnectFirstRadio(ByVal Radios As String, Optional ByVal TimeOut As Double = 1, Optional ByVal Bind As Boolean = True) As SSDRlib
        SetRadios(Radios)
        Return New SSDRlib("Test", "1.0", New Bitmap(10, 10), "", True, Bind, TimeOut)
    End Function

    ''' <summary>Handles messages until the condition holds, or the seconds have passed.</summary>
    Friend Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Double = 5) As Boolean
        Dim tEnd As DateTime = Now.AddSeconds(Seconds)
        Do Until Condition() OrElse Now > tEnd
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return Condition()
    End Function

    ''' <summary>Changes the radios' file and waits until the stand-in has taken it.</summary>
    Friend Sub ChangeRadios(ByVal Text As String, ByVal Taken As Func(Of Boolean))
        SetRadios(Text)
        Assert.True(WaitFor(Taken), "The stand-in did not take the changed file.")
    End Sub
End Module

''' <summary>
''' Plays the user at the connect dialog while its constructor waits: each step runs once its
''' condition holds. Steps not done within 30 s cancel the dialog, so a test fails rather than
''' hangs.
''' </summary>
Friend Class DialogUser
    Implements IDisposable

    Private WithEvents Ticker As New System.Windows.Forms.Timer With {.Interval = 50}
    Private ReadOnly Steps As Queue(Of Func(Of SSDRlib, Boolean))
    Private ReadOnly GiveUp As DateTime = Now.AddSeconds(30)

    Friend Sub New(ByVal ParamArray UserSteps() As Func(Of SSDRlib, Boolean))
        Steps = New Queue(Of Func(Of SSDRlib, Boolean))(UserSteps)
        Ticker.Start()
    End Sub

    Friend ReadOnly Property Done As Boolean
        Get
            Return Steps.Count = 0
        End Get
    End Property

    Friend Shared Sub Click(ByVal dlg As SSDRlib, ByVal ButtonName As String)
        CType(dlg.Controls.Find(ButtonName, True)(0), Button).PerformClick()
    End Sub

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        Dim dlg As SSDRlib = Application.OpenForms.OfType(Of SSDRlib)().FirstOrDefault()
        If IsNothing(dlg) Or Done Then Return
        If Now > GiveUp Then
            dlg.DialogResult = DialogResult.Cancel
        ElseIf Steps.Peek()(dlg) Then
            Steps.Dequeue()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
    End Sub
End Class
