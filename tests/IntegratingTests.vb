Imports System.Net.Sockets

''' <summary>
''' The Integrate button on the receiver's stand-in, set up as in StreamingTests: the tone lies in
''' channel 150 of the 201 kept between 28.35 and 28.55 MHz.
''' </summary>
Public Class IntegratingTests
    Shared Function IntegrateTo(d As String, sink As Integer, done As Func(Of SDRPlay2RSS, Boolean), ParamArray tags() As String) As SDRPlay2RSS
        ' Each test's own tags are placed ahead of these defaults, and XMLTag returns the first
        ' <tag> it meets, so a test's tag wins over a default of the same name. Numbers go through
        ' ToString, so they carry the current culture's decimal separator.
        Dim f = FormTests.OpenForm(tags.Concat({"<centerfrequency>" & (28.45).ToString() & "</centerfrequency>",
                                   "<rfbandwidth>0</rfbandwidth>", "<samplerate>" & (0.256).ToString() & "</samplerate>",
                                   "<framesize>5</framesize>", "<recordrange>" & (0.2).ToString() & "</recordrange>",
                                   "<integrationtime>" & (0.05).ToString() & "</integrationtime>", "<integraterecordtime>1</integraterecordtime>",
                                   "<integratedatapath>" & d & "</integratedatapath>", "<intdatasinkbox>" & sink & "</intdatasinkbox>", "<filterbank>False</filterbank>"}).ToArray())
        ' RunUntil checks done every 50 ms and clicks Integrate a second time once done holds, or
        ' after 30 s, so the run has stopped before the caller reads any files.
        FormTests.RunUntil(f.IntegrateButton, Function() done(f))
        Return f
    End Function

    ''' <summary>
    ''' The spectra that the File sink wrote, 201 doubles each.
    ''' </summary>
    Shared Function ReadSpectra(d As String) As Double()()
        ' Single fails the test unless the File sink left exactly one .spc file.
        Dim bytes = IO.File.ReadAllBytes(IO.Directory.GetFiles(d, "*.spc").Single())
        Dim values(bytes.Length \ 8 - 1) As Double
        Buffer.BlockCopy(bytes, 0, values, 0, bytes.Length)
        ' Each row holds 201 doubles of 8 bytes. Integer division drops a partial last row, so
        ' 2010 doubles give 10 rows.
        Return Enumerable.Range(0, values.Length \ 201).Select(Function(i) values.Skip(i * 201).Take(201).ToArray()).ToArray()
    End Function

    Shared Function Tone(bin As Double, amplitude As Double) As Short()
        Dim iq(511) As Short
        For n = 0 To 255
            iq(2 * n) = amplitude * Math.Cos(2 * Math.PI * bin * n / 256)
            iq(2 * n + 1) = amplitude * Math.Sin(2 * Math.PI * bin * n / 256)
        Next
        Return iq
    End Function

    <Fact>
    Sub EveryBlockIsIntegrated()
        Dim data(2047) As Byte
        ' The two 1024-byte halves are two frames, with a tone in bin 10 only in the first and in
        ' bin 50 only in the second.
        Buffer.BlockCopy(Tone(10, 1000), 0, data, 0, 1024)
        Buffer.BlockCopy(Tone(50, 1000), 0, data, 1024, 1024)
        Dim spec As New SpectralProcessing(256, 1, 0.1)
        Dim result(255) As Double
        spec.run(data, result)
        spec.waittofinish()
        spec.close()
        ' Each tone fills its bin in one block of two: 1000² * 256 / 2.
        Assert.InRange(result(10), 1.2E+8, 1.36E+8)
        Assert.InRange(result(50), 1.2E+8, 1.36E+8)
    End Sub

    <Fact>
    Sub WindowingCutsTheLeakageOfAnOffBinTone()
        Dim data(1023) As Byte
        ' At 10.5 the tone falls between two bins, so without a window its power leaks far out,
        ' here to bin 60, 49.5 bins away.
        Buffer.BlockCopy(Tone(10.5, 1000), 0, data, 0, 1024)
        Dim power = Function(window As Boolean)
                        Dim spec As New SpectralProcessing(256, 1, 0.1) With {.WindowFlag = window}
                        Dim result(255) As Double
                        spec.run(data, result)
                        spec.close()
                        Return result(60)
                    End Function
        ' Only a lower bound: the window must cut bin 60 by at least 15 dB.
        Assert.InRange(10 * Math.Log10(power(False) / power(True)), 15, Double.MaxValue)
    End Sub

    <Fact>
    Sub TheFlatTopWindowIsBuilt()
        Dim y = Enumerable.Repeat(1.0, 512).ToArray()
        Call New WindowFunctions(256, WindowFunctions.wfType.FlatTop).mult2(y)
        ' 1.73 times the coefficients' sum of 1 in the middle, and near 0 at the ends.
        Assert.InRange(y(256), 1.72, 1.74)
        Assert.InRange(y(0), -0.01, 0.01)
    End Sub

    <Fact>
    Sub AShortTapsFileIsRefused()
        Dim d = FormTests.TempDir()
        Dim taps = IO.Path.Combine(d, "LPF00025604.fcf")
        ' Seventeen empty lines come before ten taps of 0.5, far short of the count the message
        ' expects.
        IO.File.WriteAllText(taps, New String(CChar(vbLf), 17) & String.Concat(Enumerable.Repeat("0.5" & vbLf, 10)))
        Dim ex = Assert.Throws(Of ArgumentException)(Function() New SpectralProcessing(256, 1, 0.1, 4, 4, d))
        Assert.Equal("SpectralProcessing.process - incorrect number 11 of taps found in the filter file " & taps & "; 1024 expected.", ex.Message)
    End Sub

    <Fact>
    Sub IntegratingToRSSFeedsTheViewer()
        Dim intro As String = "", peaks As New List(Of Integer)
        Dim viewer = Threading.Tasks.Task.Run(
            Sub()
                Dim client As TcpClient = Nothing
                ' The server only listens once Integrate has started, so the viewer retries for
                ' about 10 s; if it never connects, client stays Nothing, the task faults and
                ' viewer.Wait rethrows.
                For attempt = 1 To 100
                    Try
                        client = New TcpClient("localhost", SDRPlay.RSSPort)
                        Exit For
                    Catch ex As SocketException
                        Threading.Thread.Sleep(100)
                    End Try
                Next
                Dim reader As New IO.BinaryReader(client.GetStream())
                While Not intro.EndsWith("|C 201|")
                    intro &= ChrW(reader.ReadByte())
                End While
                For frame = 1 To 5
                    ' Frames arrive last channel first, so Reverse puts them back in channel order
                    ' before the peak is taken.
                    Dim values = Enumerable.Range(0, 201).Select(Function(j) reader.ReadInt16()).Reverse().ToArray()
                    ' A failed assert here faults the task, which stops the run through
                    ' IsCompleted and shows up at viewer.Wait.
                    Assert.Equal({&HFE, &HFE}, reader.ReadBytes(2).Select(Function(b) CInt(b)))
                    peaks.Add(FormTests.Peak(values))
                Next
                client.Close()
            End Sub)
        IntegrateTo(FormTests.TempDir(), 0, Function(f) viewer.IsCompleted, "<logscale>True</logscale>", "<rssscale>" & (0.01).ToString() & "</rssscale>")
        viewer.Wait()
        ' The span of 200000 Hz at 1 kHz a channel, ends included, gives 201 channels. The tone at
        ' 28.5 MHz lies (28.5 − 28.35) / 0.001 = 150 channels above the low edge.
        Assert.Equal("F 28450000|S 200000|O 0|C 201|", intro)
        Assert.Equal({150, 150, 150, 150, 150}, peaks)
        ' Each kind of receiver sizes its frames for one or two receivers.
        For Each c In {(ReceiverType.DPS, 2), (ReceiverType.FSX200, 1), (ReceiverType.SDR14, 1)}
            Dim server As New RSSServer(SDRPlay.RSSPort, 5, 1000, 10000, 0, c.Item1)
            server.stopall()
            Assert.Equal(c.Item2, server.ReceiverCount)
        Next
    End Sub

    <Fact>
    Sub IntegratingToSPSExportsTheBufferOnTrigger()
        Dim d = FormTests.TempDir(), started = Now
        IntegrateTo(d, 1, Function(f)
                              ' After a second with no file, Trigger is clicked on each 50 ms tick
                              ' until the SPS export appears.
                              If (Now - started).TotalSeconds > 1 AndAlso IO.Directory.GetFiles(d).Length = 0 Then f.TriggerEventButton.PerformClick()
                              Return IO.Directory.GetFiles(d).Length > 0
                          End Function, "<logscale>True</logscale>", "<rssscale>" & (0.00025).ToString() & "</rssscale>")
        Dim r As New SPSReader(IO.Directory.GetFiles(d, "*.sps").First())
        ' One second of 50-frame spectra; the newest comes last.
        Assert.Equal(20, r.naxis1)
        Dim last() As Short = Nothing
        ' Each read of spectrum returns the next row, so the loop leaves the newest row in last.
        For i = 1 To r.naxis1 : last = r.spectrum : Next
        Assert.Equal(150, FormTests.Peak(last))
        r.close()
    End Sub

    <Fact>
    Sub IntegratingThroughTheFilterBankKeepsTheTone()
        Dim d = FormTests.TempDir(), started = Now
        ' The caller's True shadows the default False, so this run goes through the filter bank.
        IntegrateTo(d, 2, Function(f) (Now - started).TotalSeconds > 1, "<filterbank>True</filterbank>")
        Dim spectra = ReadSpectra(d)
        Assert.NotEmpty(spectra)
        Assert.All(spectra, Sub(s) Assert.Equal(150, FormTests.Peak(s)))
    End Sub

    <Fact>
    Sub GainDownDuringARunRaisesTheToneByOneDecibel()
        Dim d = FormTests.TempDir(), clickedat = 0.0
        ' The status counts the spectra; the click comes after ten, the stop ten after that.
        IntegrateTo(d, 2, Function(f)
                              ' Val reads the number starting at the status text's 17th character
                              ' and gives 0 when no number is there.
                              Dim n = Val(Mid(f.StatusText.Text, 17))
                              If clickedat = 0 AndAlso n > 10 Then f.GainDownButton.PerformClick() : clickedat = n
                              Return clickedat > 0 AndAlso n > clickedat + 10
                          End Function, "<logscale>True</logscale>")
        Dim spectra = ReadSpectra(d)
        ' With log scale the tone's rise shows as a difference: one gain step down must add about
        ' 1 dB.
        Assert.InRange(spectra.Last()(150) - spectra.First()(150), 0.7, 1.3)
    End Sub

    <Fact>
    Sub BackgroundSubtractionTakesTheBackgroundOut()
        Dim d = FormTests.TempDir(), started = Now
        IntegrateTo(d, 2, Function(f) (Now - started).TotalSeconds > 1, "<backgroundaverageenable>True</backgroundaverageenable>", "<backgroundaveragecount>3</backgroundaveragecount>")
        Dim spectra = ReadSpectra(d)
        ' More than four spectra leaves at least two past the first three to check.
        Assert.True(spectra.Length > 4)
        Dim tone = spectra(0)(150)
        ' The first spectrum is taken before three spectra of background exist, so it still shows
        ' the tone.
        Assert.Equal(150, FormTests.Peak(spectra(0)))
        For Each s In spectra.Skip(3)
            Assert.InRange(s(150), -0.05 * tone, 0.05 * tone)
        Next
    End Sub
End Class
