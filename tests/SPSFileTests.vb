''' <summary>
''' Spectrogram files: SPSWriter and SPSReader agree, and SPSMerge joins, cuts and exports them.
''' </summary>
Public Class SPSFileTests
    Shared ReadOnly t0 As New Date(2026, 3, 1, 12, 0, 0)

    ''' <summary>
    ''' The observatory comes from a folder with no ObservatoryLast.obs, so it holds the designer's
    ''' defaults.
    ''' </summary>
    Sub New()
        SPSWriter.obs = New ObservatoryData(FormTests.TempDir())
    End Sub

    ''' <summary>
    ''' Writes rows as a twelve-bit file covering 10 to 11 MHz, from start for one hour.
    ''' </summary>
    Shared Function WriteFile(d As String, name As String, start As Date, ParamArray rows()() As Short) As String
        Dim w As New SPSWriter(rows.Length, rows(0).Length, False, ColorRes.twelvebit)
        For Each row In rows : w.spectrum = row : Next
        w.freqcent = 10500000.0 : w.freqspan = 1000000.0
        w.dateobs = start : w.dateend = start.AddHours(1)
        w.export(name, d)
        Return IO.Path.Combine(d, name)
    End Function

    Shared Function Rows(r As SPSReader) As Short()()
        Dim all = Enumerable.Range(0, r.naxis1).Select(Function(i) r.spectrum).ToArray()
        r.close()
        Return all
    End Function

    ''' <summary>
    ''' Merges rows written as two files of one hour each, the second an hour after the first.
    ''' </summary>
    Shared Function Merge(first()() As Short, second()() As Short) As SPSMerge
        Dim d = FormTests.TempDir()
        Return New SPSMerge(WriteFile(d, "a.sps", t0, first), WriteFile(d, "b.sps", t0.AddHours(1), second))
    End Function

    Shared Function Exported(m As SPSMerge) As SPSReader
        Dim d = FormTests.TempDir()
        m.export("m.sps", d)
        Return New SPSReader(IO.Path.Combine(d, "m.sps"))
    End Function

    <Fact>
    Sub WrittenFileReadsBack()
        SPSWriter.obs.ObserverBox.Text = "José"
        SPSWriter.obs.LocationBox.Text = New String("x"c, 45)
        SPSWriter.obs.updatedata()
        Dim written = {New Short() {1, 2, 3, 4}, New Short() {5, 6, 7, 8}, New Short() {4095, 0, 9, 10}}
        Dim r = New SPSReader(WriteFile(FormTests.TempDir(), "x.sps", t0, written))
        Assert.Equal(3, r.naxis1)
        Assert.Equal(4, r.naxis2)
        Assert.Equal(ColorRes.twelvebit, r.c)
        Assert.Equal(10500000.0, r.freqcent)
        Assert.Equal(1000000.0, r.freqspan)
        Assert.Equal(t0, r.dateobs)
        Assert.Equal(t0.AddHours(1), r.dateend)
        ' The header's text fields take one ASCII character a place, cut to their widths.
        Assert.Equal("Jos?", r.author)
        Assert.Equal(New String("x"c, 40), r.location)
        Assert.Equal(-4S, r.timezone)
        Assert.Equal(written, Rows(r))
        ' With no observatory data the station fields stay empty.
        SPSWriter.obs = Nothing
        r = New SPSReader(WriteFile(FormTests.TempDir(), "y.sps", t0, written))
        Assert.Equal(0S, r.timezone)
        Assert.Equal(written, Rows(r))
        Assert.Equal("20260301T120000.sps", New SPSWriter(1, 1, False).standardfilename(Date.SpecifyKind(t0, DateTimeKind.Utc)))
    End Sub

    <Fact>
    Sub MergeJoinsFilesInTime()
        Dim r = Exported(Merge({New Short() {1, 2}}, {New Short() {3, 4}, New Short() {5, 6}}))
        Assert.Equal(t0, r.dateobs)
        Assert.Equal(t0.AddHours(2), r.dateend)
        Assert.Equal({New Short() {1, 2}, New Short() {3, 4}, New Short() {5, 6}}, Rows(r))
    End Sub

    <Fact>
    Sub SubtractBackgroundTakesTheMeanOfTheRowsAsked()
        Dim m = Merge({New Short() {10, 100}, New Short() {20, 300}}, {New Short() {40, 200}})
        ' limits(1) = 2 and limits(2) = 1 average rows 1 and 2: 30 and 250.
        m.subtractbackground({0, 2, 1})
        Assert.Equal({New Short() {-20, -150}, New Short() {-10, 50}, New Short() {10, -50}}, Rows(Exported(m)))
    End Sub

    ''' <summary>
    ''' The merge's file dialog is cancelled as soon as it shows.
    ''' </summary>
    <Fact>
    Sub CancellingTheMergeDialogIsReported()
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal)
                               If dialog IsNot Nothing Then t.Stop() : dialog.DialogResult = DialogResult.Cancel
                           End Sub
        t.Start()
        Assert.Throws(Of ArgumentException)(Function() New SPSMerge())
    End Sub

    <Fact>
    Sub FrequencySegmentAveragesAndClipsColumns()
        Dim m = Merge({New Short() {1, 3, 10, 20, 7}}, {New Short() {2, 4, 6, 8, 9}})
        m.frequencysegment(2)
        Assert.Equal({New Short() {2, 15}, New Short() {3, 7}}, Rows(Exported(m)))
        m.frequencysegment(1, 1)
        Assert.Equal({New Short() {2}, New Short() {3}}, Rows(Exported(m)))
    End Sub

    <Fact>
    Sub TimeSegmentKeepsTheRowsAndTimesAsked()
        Dim m = Merge({New Short() {0}, New Short() {1}}, {New Short() {2}, New Short() {3}})
        ' Four rows over two hours: rows 1 to 2 start 30 minutes in and end 60 minutes in.
        m.timesegment(1, 2)
        Dim r = Exported(m)
        Assert.Equal(t0.AddMinutes(30), r.dateobs)
        Assert.Equal(t0.AddMinutes(60), r.dateend)
        Assert.Equal({New Short() {1}, New Short() {2}}, Rows(r))
    End Sub

    <Fact>
    Sub LinearWriterRefusesASpectrumPastItsRows()
        Dim w As New SPSWriter(1, 2, False)
        w.spectrum = {1S, 2S}
        Assert.Throws(Of ApplicationException)(Sub() w.spectrum = {3S, 4S})
    End Sub

    <Fact>
    Sub CircularWriterExportsOldestToNewest()
        Dim w As New SPSWriter(3, 1, True, ColorRes.twelvebit)
        For v As Short = 1 To 5 : w.spectrum = {v} : Next
        Dim d = FormTests.TempDir()
        w.export("c.sps", d)
        Assert.Equal({New Short() {3}, New Short() {4}, New Short() {5}}, Rows(New SPSReader(IO.Path.Combine(d, "c.sps"))))
    End Sub
End Class
