Imports System.IO
Imports System.Net
Imports System.Threading.Tasks
Imports projSDRAutoCenter

''' <summary>The program's shared routines in modCommon.</summary>
Public Class CommonTests
    <Fact>
    Public Sub DurationsWithAnyUnitWordAddUp()
        ' Each duration is an offset from the OLE Automation zero date, so the expected value is
        ' that date plus each part in turn.
        Dim Zero As Date = Date.FromOADate(0)
        Assert.Equal(Zero.AddDays(3), modCommon.GetTimeFromString("3 days"))
        Assert.Equal(Zero.AddSeconds(2), modCommon.GetTimeFromString("2 seconds"))
        Assert.Equal(Zero.AddMonths(2), modCommon.GetTimeFromString("2 months"))
        ' Unit words may be full or short ("year", "mon", "hrs", "mins", "secs"), and commas
        ' between parts are optional; all six parts must add up.
        Assert.Equal(Zero.AddYears(1).AddMonths(2).AddDays(3).AddHours(4).AddMinutes(5).AddSeconds(6),
                     modCommon.GetTimeFromString("1 year, 2 mon, 3 days, 4 hrs 5 mins, 6 secs"))
    End Sub

    <Fact>
    Public Sub ReadingACSVFileLeavesItClosed()
        Dim FileName As String = Path.GetTempFileName()
        ' The file has a header row and one data row, with LF line ends.
        File.WriteAllText(FileName, "Name,MHz" & vbLf & "Calling,14.300" & vbLf)
        Dim Header As String() = Nothing
        Dim Rows As New List(Of String())
        ' With True, the first line is taken as the header, so Rows(0) holds the first data row.
        Assert.True(modCommon.ReadCSVfile(FileName, True, Header, Rows))
        Assert.Equal({"Calling", "14.300"}, Rows(0))
        ' The files this process holds open, as Linux lists them.
        Using ls As Process = Process.Start(New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Assert.DoesNotContain(FileName, ls.StandardOutput.ReadToEnd())
        End Using
        File.Delete(FileName)
    End Sub

    <Fact>
    Public Sub UnsignedValuesCompareEitherWayRound()
        ' 1 and 3 are 2 apart, within a tolerance of 2, while 1 and 4 are 3 apart, beyond it. With
        ' the smaller value first, a plain unsigned a − b would fall below zero.
        Assert.True(modCommon.AlmostEquals(CByte(1), CByte(3), CByte(2)))
        Assert.False(modCommon.AlmostEquals(CByte(1), CByte(4), CByte(2)))
        Assert.True(modCommon.AlmostEquals(1UI, 3UI, 2UI))
        Assert.False(modCommon.AlmostEquals(1UI, 4UI, 2UI))
    End Sub

    <Fact>
    Public Sub WebChecksReleaseTheirConnectionsAndARefusedDownloadFails()
        Using Site As New LocalSite()
            ' The four rounds run in a task, so checks that kept connections open and stalled
            ' would show up as a timeout rather than a hung test.
            Dim Checks As Task(Of Boolean) = Task.Run(
                Function()
                    For i As Integer = 1 To 4
                        If Not modCommon.WebSiteIsAvailable(Site.URL & "index.txt") Then Return False
                        If Not modCommon.WebFileExists(Site.URL & "index.txt") Then Return False
                    Next
                    Return True
                End Function)
            Assert.True(Checks.Wait(20000), "the checks stalled")
            Assert.True(Checks.Result)

            Dim FileName As String = Path.GetTempFileName()
            Dim ErrMsg As String = ""
            ' GetTempFileName has already created the file, so with Overwrite False the download
            ' must be refused and its message must start with "Download failed!".
            Assert.False(modCommon.DownloadFile(Site.URL & "index.txt", FileName, Overwrite:=False, ErrMsg:=ErrMsg))
            Assert.StartsWith("Download failed!", ErrMsg)
            File.Delete(FileName)
        End Using
    End Sub

    ''' <summary>A web site on this machine that answers every request with the same text.</summary>
    Private Class LocalSite
        Implements IDisposable
        Private ReadOnly Listener As New HttpListener()
        Friend ReadOnly URL As String

        Friend Sub New()
            ' Binding to port 0 lets the system pick a free port. The probe is stopped so that
            ' HttpListener can take that port.
            Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            URL = "http://localhost:" & CType(Probe.LocalEndpoint, IPEndPoint).Port & "/"
            Probe.Stop()
            Listener.Prefixes.Add(URL)
            Listener.Start()
            ' The serving loop runs on its own task. Once Dispose closes the listener, GetContext
            ' throws and the loop ends.
            Task.Run(Sub()
                         Do While Listener.IsListening
                             Dim Context As HttpListenerContext
                             Try
                                 Context = Listener.GetContext()
                             Catch ex As Exception
                                 Exit Do
                             End Try
                             Dim Body As Byte() = Text.Encoding.ASCII.GetBytes("hello")
                             Context.Response.ContentLength64 = Body.Length
                             ' Content-Length is set on every reply, but a HEAD request gets only
                             ' the headers.
                             If Context.Request.HttpMethod <> "HEAD" Then Context.Response.OutputStream.Write(Body, 0, Body.Length)
                             Context.Response.Close()
                         Loop
                     End Sub)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Close()
        End Sub
    End Class
End Class
