''' <summary>
''' The Stream button on the receiver's stand-in, whose tone lies at 28.5 MHz: tuned to 28.45 MHz
''' at 0.256 MHz with 256-sample frames, each bin is 1 kHz wide and the tone sits in bin 178.
''' </summary>
Public Class StreamingTests
    ''' <summary>
    ''' In Hz, so that it can be set against the header's freqcent and freqspan.
    ''' </summary>
    Const Tone As Double = 28500000.0

    ''' <summary>
    ''' Streams into d from a window set up for the tone, until count files match stopwhen.
    ''' </summary>
    Shared Function StreamTo(d As String, sink As Integer, span As Double, stopwhen As String, count As Integer) As SDRPlay2RSS
        Dim f = FormTests.OpenForm("<centerfrequency>" & (28.45).ToString() & "</centerfrequency>",
                                   "<rfbandwidth>0</rfbandwidth>", "<samplerate>" & (0.256).ToString() & "</samplerate>",
                                   "<framesize>5</framesize>", "<recordrange>" & span.ToString() & "</recordrange>",
                                   "<streamingrecordtime>1</streamingrecordtime>", "<streamingdatapath>" & d & "</streamingdatapath>",
                                   "<strdatasinkbox>" & sink & "</strdatasinkbox>", "<logscale>True</logscale>",
                                   "<rssscale>" & (0.00025).ToString() & "</rssscale>")
        ' Waits for count files matching stopwhen, or for 30 s.
        FormTests.RunUntil(f.StreamingButton, Function() IO.Directory.GetFiles(d, stopwhen).Length >= count)
        Return f
    End Function

    Shared Function ReadRows(file As String) As SPSReader
        Dim r As New SPSReader(file)
        Assert.True(r.naxis1 > 0)
        Return r
    End Function

    <Fact>
    Sub StreamingToSPSRecordsTheToneInItsChannel()
        Dim d = FormTests.TempDir()
        Dim f = StreamTo(d, 0, 0.2, "*.sps", 1)
        Assert.StartsWith("Done.", f.StatusText.Text)
        For Each file In IO.Directory.GetFiles(d, "*.sps")
            Dim r = ReadRows(file)
            Assert.Equal(201, r.naxis2)
            ' (28500000 − (28450000 − 100000)) / (200000 / 200) = 150000 / 1000 = 150.
            Dim expected = CInt((Tone - (r.freqcent - r.freqspan / 2)) / (r.freqspan / (r.naxis2 - 1)))
            Assert.Equal(150, expected)
            For i = 1 To r.naxis1
                Assert.Equal(expected, FormTests.Peak(r.spectrum))
            Next
            Assert.True(r.dateend > r.dateobs)
            r.close()
        Next
    End Sub

    <Fact>
    Sub StreamingToFileWritesTheRawSamples()
        Dim d = FormTests.TempDir()
        ' Waiting for two .iq files means the first, by name order, is already complete.
        StreamTo(d, 1, 0.2, "*.iq", 2)
        Dim first = IO.Directory.GetFiles(d, "*.iq").OrderBy(Function(x) x).First()
        Dim bytes = IO.File.ReadAllBytes(first)
        Assert.Equal(1000 * 256 * 4, bytes.Length)
        Dim samples(bytes.Length \ 2 - 1) As Short
        Buffer.BlockCopy(bytes, 0, samples, 0, bytes.Length)
        ' Samples must stay within the 12-bit range −2048 to 2047 while the tone still reaches at
        ' least 10 either way.
        Assert.InRange(samples.Max(), 10, 2047)
        Assert.InRange(samples.Min(), -2048, -10)
    End Sub

    <Fact>
    Sub StreamingSpanWiderThanTheSampleRateKeepsEveryBin()
        Dim d = FormTests.TempDir()
        ' A 20 MHz span is wider than the 0.256 MHz sample rate, so all 256 bins are kept, and the
        ' tone lands 50 bins above the middle bin 128, in bin 178.
        StreamTo(d, 0, 20, "*.sps", 1)
        Dim r = ReadRows(IO.Directory.GetFiles(d, "*.sps").First())
        Assert.Equal(256, r.naxis2)
        Assert.Equal(178, FormTests.Peak(r.spectrum))
        r.close()
    End Sub
End Class
