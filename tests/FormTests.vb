<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The main window's own jobs: its configuration file, the observatory file and the checks it
''' makes before a run.
''' </summary>
Public Class FormTests
    Shared Function TempDir() As String
        Dim d = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Opens the main window as the program does and loads a configuration holding the given tags.
    ''' </summary>
    Shared Function OpenForm(ParamArray tags() As String) As SDRPlay2RSS
        Dim f As New SDRPlay2RSS()
        f.Show()
        Dim config = IO.Path.Combine(TempDir(), "test.config")
        IO.File.WriteAllText(config, String.Join(vbCrLf, tags))
        f.loadconfig(config)
        Return f
    End Function

    ''' <summary>
    ''' Clicks button to start a run and clicks it again to stop once done holds, or after 30 s.
    ''' </summary>
    Shared Sub RunUntil(button As Button, done As Func(Of Boolean))
        Dim started = Now
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               If done() OrElse (Now - started).TotalSeconds > 30 Then t.Stop() : button.PerformClick()
                           End Sub
        t.Start()
        button.PerformClick()
    End Sub

    ''' <summary>
    ''' The channel of a row's highest value.
    ''' </summary>
    Shared Function Peak(Of T As IComparable)(row() As T) As Integer
        Return Array.IndexOf(row, row.Max())
    End Function

    <Fact>
    Sub SavedConfigurationLoadsIntoANewForm()
        Dim d = TempDir()
        Dim a = OpenForm("<streamingdatapath>" & d & "</streamingdatapath>", "<integratedatapath>/tmp/données</integratedatapath>", "<filterbank>False</filterbank>")
        a.CenterFrequencyBox.Text = "1420.4"
        a.RFBandwidthBox.SelectedIndex = 3
        a.SampleRateBox.Text = "2.0"
        a.FrameSizeBox1.SelectedIndex = 7
        a.RecordRangeBox.Text = "1.2"
        a.LogScaleMenuItem.PerformClick()
        a.PolyphaseFilterBankToolStripMenuItem.PerformClick()
        Dim first = IO.Path.Combine(d, "a.config"), second = IO.Path.Combine(d, "b.config")
        a.saveconfig(first)

        Dim b As New SDRPlay2RSS()
        b.Show()
        b.loadconfig(first)
        Assert.Equal("1420.4", b.CenterFrequencyBox.Text)
        Assert.Equal(3, b.RFBandwidthBox.SelectedIndex)
        Assert.Equal("2.0", b.SampleRateBox.Text)
        Assert.Equal(7, b.FrameSizeBox1.SelectedIndex)
        Assert.Equal("1.2", b.RecordRangeBox.Text)
        Assert.True(b.LogScaleMenuItem.Checked And b.StreamLogScaleMenuItem.Checked)
        Assert.True(b.pfb)
        b.saveconfig(second)
        Assert.Equal(IO.File.ReadAllText(first), IO.File.ReadAllText(second))
        Assert.Contains("<streamingdatapath>" & d & "</streamingdatapath>", IO.File.ReadAllText(second))
        Assert.Contains("<integratedatapath>/tmp/données</integratedatapath>", IO.File.ReadAllText(second))
    End Sub

    <Fact>
    Sub SavedObservatoryLoadsIntoNewObservatoryData()
        Dim d = TempDir()
        Dim a As New ObservatoryData(d)
        a.ObserverBox.Text = "Observer"
        a.ObservatoryBox.Text = "Station"
        a.LocationBox.Text = "Montréal"
        a.LatitudeBox.Text = (45.5).ToString()
        a.LongitudeBox.Text = (-75.25).ToString()
        a.TimeZoneBox.Text = "-5"
        a.saveconfig(IO.Path.Combine(d, "ObservatoryLast.obs"))

        Dim b As New ObservatoryData(d)
        Assert.Equal("Observer", b.data.observer)
        Assert.Equal("Station", b.data.observatory)
        Assert.Equal("Montréal", b.data.location)
        Assert.Equal(45.5, b.data.latitude)
        Assert.Equal(-75.25, b.data.longitude)
        Assert.Equal(-5, b.data.timezone)
    End Sub

    <Fact>
    Sub IntegrateRejectsABandwidthAboveTheSampleRate()
        Dim f = OpenForm()
        f.SampleRateBox.Text = (6.0).ToString("F1")
        f.IntegrateButton.PerformClick()
        Assert.Equal(String.Format("SDRPlay2RSS.Integrate - rf passband ({0:F2} MHz) > sample rate ({1:F2} MHz)", 8.0, 6.0), f.StatusText.Text)
        Assert.Null(GetType(SDRPlay2RSS).GetField("device", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
    End Sub

    ''' <summary>
    ''' A start that fails, on a box that does not convert or a data path that does not exist, is
    ''' reported and leaves both buttons ready for the next run.
    ''' </summary>
    <Fact>
    Sub AFailedStartIsReportedAndResets()
        Dim missing = "<streamingdatapath>" & IO.Path.Combine(TempDir(), "missing") & "</streamingdatapath>"
        For Each c In {({"<centerfrequency></centerfrequency>"}, "SDRPlayTest.Streaming - "),
                       ({"<rssscale>x</rssscale>"}, "SDRPlayTest.Streaming - "),
                       ({missing, "<strdatasinkbox>1</strdatasinkbox>"}, "SDRPlayTest.Streaming - "),
                       ({"<samplerate>abc</samplerate>"}, "SDRPlay2RSS.Integrate - "),
                       ({"<rssscale>x</rssscale>"}, "SDRPlay2RSS.Integrate - ")}
            Dim f = OpenForm(c.Item1)
            If c.Item2.Contains("Streaming") Then f.StreamingButton.PerformClick() Else f.IntegrateButton.PerformClick()
            Assert.StartsWith(c.Item2, f.StatusText.Text)
            Assert.True(f.StreamingButton.Enabled AndAlso f.IntegrateButton.Enabled)
        Next
    End Sub

    ''' <summary>
    ''' Closing the window during a stream stops it, and its last file is written. A stream that goes on
    ''' is stopped after 5 s, and the test fails.
    ''' </summary>
    <Fact>
    Sub ClosingTheWindowStopsARun()
        Dim d = TempDir()
        Dim f = OpenForm("<streamingdatapath>" & d & "</streamingdatapath>", "<rfbandwidth>0</rfbandwidth>", "<samplerate>" & (0.256).ToString() & "</samplerate>")
        Dim closedat As Date, t As New Timer With {.Interval = 500}
        AddHandler t.Tick, Sub()
                               If closedat = Nothing Then closedat = Now : f.Close()
                               If (Now - closedat).TotalSeconds > 5 Then t.Stop() : GetType(SDRPlay2RSS).GetField("stopflag", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(f, True)
                           End Sub
        t.Start()
        f.StreamingButton.PerformClick()
        t.Stop()
        ' Closing saved ReceiverLast.config here, which the next window would load.
        IO.File.Delete("ReceiverLast.config")
        Assert.InRange((Now - closedat).TotalSeconds, 0, 5)
        Assert.Single(IO.Directory.GetFiles(d, "*.sps"))
    End Sub

    <Fact>
    Sub ABadOffsetIncrementLeavesTheOffset()
        Dim f = OpenForm()
        f.OffsetIncrementBox.Text = "abc"
        f.OffsetUpButton.PerformClick()
        Assert.Equal("0.1", f.OffsetLabel.Text)
        Assert.StartsWith("SDRPlay2RSS.OffsetUpButton_click - ", f.StatusText.Text)
    End Sub
End Class
