Imports System.Math
Imports SDRPlayTest.SDRPlay
Imports SDRPlayTest.RSS

''' <summary>
''' Form that drives one SDRPlay receiver in two exclusive modes, streaming and integrating. Each
''' button handler builds an SDRPlay from the form's controls, runs it, copies the final offset and
''' gain back into fields, then drops it. While a run is active, the shared device and stopflag
''' fields let the menu, gain and offset handlers act on the live device.
''' </summary>
Public Class SDRPlay2RSS
    ''' <summary>
    ''' Shared by both modes and passed to the device at the start of a run. A second click on the
    ''' active button toggles it, and close or exit sets it; each run resets it to False when it
    ''' ends.
    ''' </summary>
    Private stopflag As Boolean = False
    ''' <summary>
    ''' Saved before a button turns yellow and restored from here when the run ends.
    ''' </summary>
    Private bgcolor As Color    'start button background color while acquiring
    ''' <summary>
    ''' Non-Nothing only while a run is set up or active. The other handlers test it to choose
    ''' between changing the live device and changing the stored fields.
    ''' </summary>
    Private device As SDRPlay
    ''' <summary>
    ''' Kept opposite to the window function flag by the two menu handlers: turning either on clears
    ''' the other.
    ''' </summary>
    Public pfb As Boolean = False    'filterbank flag
    ''' <summary>
    ''' Never lowered below 0 by the gain buttons. It is copied back from the device after each run,
    ''' so a change made during a run carries over to the next.
    ''' </summary>
    Private gr As Double = 40       'gain reduction
    Private offset As Double = 0.1  'DC offset
    Private triggerthreshold As Single = 0 'trigger for recording data to file
    ''' <summary>
    ''' Whole number; an entry such as 10.6 is rounded to 11 when typed in or read from the config.
    ''' </summary>
    Private backgroundaveragecount As Integer = 10 'number of spectra in an average
    ''' <summary>
    ''' Seconds. It is turned into a device duration by multiplying by the sample rate and dividing
    ''' by device.N.
    ''' </summary>
    Private Streamingrecordtime As Double = 10D 'duration of streaming file saves
    ''' <summary>
    ''' Seconds. Integrate start divides by the frame size to get the circular buffer length in
    ''' frames.
    ''' </summary>
    Private Integraterecordtime As Double = 10D 'ciurcular buffer duration
    Private StreamingDataPath As String = "." 'path for spectral files
    Private IntegrateDataPath As String = "." 'path for spectral files
    Private FilterTapsPath As String = "." 'path for filter taps file
    ''' <summary>
    ''' Set for the whole of a streaming run. While it is set, a streaming click only toggles
    ''' stopflag.
    ''' </summary>
    Private streamingbusy As Boolean = False
    ''' <summary>
    ''' Set for the whole of an integrating run. With device it keeps a second integrating run from
    ''' starting.
    ''' </summary>
    Private integratebusy As Boolean = False
    Private observatorypath As String
    ''' <summary>
    ''' Path of the config file last loaded or saved. The Save menu reuses it, and it is returned
    ''' unchanged when a load or save is cancelled.
    ''' </summary>
    Private filelast As String = Nothing 'configuration filename
    ''' <summary>
    ''' Cleared after every integrating run, so background subtraction has to be switched on again
    ''' for each run.
    ''' </summary>
    Private bgs As Boolean = False 'background subtraction


    'multipliers
    Private Shared MHz As Double = 1000000.0
    ''' <summary>
    ''' The bandwidth enum value is divided by this to get MHz for the passband check against the
    ''' sample rate.
    ''' </summary>
    Private Shared kHz As Double = 1000.0

    Private Sub SDRPlayTest_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set default size and bandwidth of I/Q data
        RFBandwidthBox.SelectedIndex = 7
        GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
        OffsetLabel.Text = sprintf("%-3.1f", offset)
        ' Frame size is 1 << (index + 3), so index 5 gives 256 samples.
        FrameSizeBox1.SelectedIndex = 5

        'load default configuration
        filelast = loadconfig(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "ReceiverLast.config"))
        ' Set after the config is loaded, so both sink boxes always start at their first entry
        ' whatever the file held.
        StrDataSinkBox.SelectedIndex = 0 'FD->SPS
        IntDataSinkBox.SelectedIndex = 0 'FD->RSS
        StatusText.Text = "Initialized."

        ' Built only once per process, from the observatory path the config just supplied.
        If SPSWriter.obs Is Nothing Then 'filll in observatory data for ..dat file
            SPSWriter.obs = New ObservatoryData(observatorypath)
        End If
    End Sub

    ''' <summary>
    ''' Runs a streaming acquisition inside this handler. The handler sets up the device, calls
    ''' Streaming, then resets the controls and flags whether the run succeeded or failed.
    ''' </summary>
    Private Sub StreamingButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StreamingButton.Click
        Dim rfbw As mir_sdr_Bw_MHzT 'intermediate frequency bandwidth
        Dim cf As Double, sr As Double, framesize As Integer 'center frequency, sample rate
        Dim span As Double, f1 As Double, f2 As Double
        Dim sinktype As DataSinkType

        ' A click during a run falls through to the Else branch and only toggles stopflag. The
        ' Integrate button is disabled here, so both modes cannot be started together from the
        ' buttons.
        If (Not streamingbusy) Then 'not already rssing
            IntegrateButton.Enabled = False
            IntTimeBox.Enabled = False

            streamingbusy = True
            StatusText.Text = "Streaming ..."
            bgcolor = StreamingButton.BackColor
            StreamingButton.BackColor = Color.Yellow

            'retrieve configuration
            Select Case RFBandwidthBox.SelectedIndex
                Case 0
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_0_200
                Case 1
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_0_300
                Case 2
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_0_600
                Case 3
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_1_536
                Case 4
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_5_000
                Case 5
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_6_000
                Case 6
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_7_000
                Case 7
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_8_000
            End Select
            ' Lets the yellow button and status text repaint before the device is opened.
            Application.DoEvents()

            Try
                ' Implicit conversion of the text to Double. Non-numeric text throws, and the
                ' outer Catch reports it without creating a device.
                cf = CenterFrequencyBox.Text * MHz
                sr = SampleRateBox.Text * MHz
                framesize = 1 << (FrameSizeBox1.SelectedIndex + 3)

                ' For index 7 (enum 8000), 8000 / 1000 = 8 MHz. With a 6 MHz sample rate, 8 > 6,
                ' so the run is refused before the device is opened.
                If (rfbw / kHz > sr / MHz) Then
                    Throw New ArgumentException(sprintf("rf passband (%4.2f MHz) > sample rate (%4.2f MHz)", rfbw / kHz, sr / MHz))
                End If

                device = New SDRPlay(cf, rfbw, sr, framesize, AddressOf statustextcallback)
                device.GainReduction = gr
                device.Offset = offset
                device.backgroundaveragecount = backgroundaveragecount
                device.TrigThreshold = triggerthreshold
                ' Must be set after the constructor, because it reads the device's own SampleRate
                ' and N.
                device.StreamingDuration = CLng(Streamingrecordtime * device.SampleRate / device.N)
                device.RSSScale = RSSScaleBox.Text
                device.LogScale = LogScaleMenuItem.Checked
                device.winflag = StreamWindowingMenuItem.Checked

                'find filter function
                Try
                    ' A blank or non-numeric record range falls back to the full sample rate as
                    ' the span.
                    span = RecordRangeBox.Text * MHz
                Catch
                    span = sr
                End Try
                ' The span is centred on the tuned frequency. For cf = 100 MHz and a 2 MHz span,
                ' f1 = 99 MHz and f2 = 101 MHz.
                f1 = cf - span / 2
                f2 = cf + span / 2

                Select Case (StrDataSinkBox.SelectedIndex)
                    Case 0
                        sinktype = DataSinkType.SPS
                    Case 1
                        sinktype = DataSinkType.File
                End Select

                Try
                    ' Returns only when streaming ends, so the lines below run after the run is
                    ' over.
                    device.Streaming(stopflag, f1, f2, sinktype, StatusText, StreamingDataPath)
                    StatusText.Text = "Done."
                Catch ex As IndexOutOfRangeException
                    StatusText.Text = "SDRPlayTest.Streaming - " & ex.Message
                End Try

                ' Keeps any live gain and offset changes for the next run and the next config
                ' save.
                offset = device.Offset
                gr = device.GainReduction
                device = Nothing
            Catch ex As Exception
                StatusText.Text = "SDRPlayTest.Streaming - " + ex.Message
            End Try

            StreamingButton.BackColor = bgcolor
            IntegrateButton.Enabled = True
            IntTimeBox.Enabled = True

            ' Repeated so the device is released on the error path too, where the line inside Try
            ' was skipped.
            device = Nothing
            ' Cleared so a stop request made during this run does not stop the next one.
            stopflag = False
            streamingbusy = False
        Else 'already rss-ing
            stopflag = Not stopflag
        End If
    End Sub

    ''' <summary>
    ''' Runs an integrating acquisition inside this handler. The flow matches streaming, but the
    ''' passband check only reports a status, and background subtraction is switched off afterwards.
    ''' </summary>
    Private Sub IntegrateButton_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles IntegrateButton.Click
        'set parameters for intergrating device
        Dim rfbw As mir_sdr_Bw_MHzT 'intermediate frequency bandwidth
        Dim cf As Double, sr As Double, framesize As Integer 'center frequency, sample rate
        Dim span As Double
        Dim f1 As Double, f2 As Double
        Dim sinktype As DataSinkType

        ' Also requires device to be Nothing, so an integrating run cannot start while a streaming
        ' device exists.
        If Not integratebusy AndAlso _
        device Is Nothing Then 'rssBusy = false and device=Nothing
            integratebusy = True
            ' Cleared before the run, so a stop request left over from an earlier run does not end
            ' this one at once.
            stopflag = False
            StatusText.Text = "Integrating ..."

            StreamingButton.Enabled = False

            'get configuration
            'get the intermediate frequency bandwidth as shown in the RFBandwidthBox
            ' the enum mir_sdr_Bw_MHzT.mir_sdr_BW_#_### has the form x000 where x.fff MHz = the passband.
            Select Case RFBandwidthBox.SelectedIndex
                Case 0
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_0_200
                Case 1
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_0_300
                Case 2
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_0_600
                Case 3
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_1_536
                Case 4
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_5_000
                Case 5
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_6_000
                Case 6
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_7_000
                Case 7
                    rfbw = mir_sdr_Bw_MHzT.mir_sdr_BW_8_000
            End Select
            Application.DoEvents()

            Try
                'determine center freq and rate
                cf = CenterFrequencyBox.Text * MHz
                sr = SampleRateBox.Text * MHz
                ' Same mapping as streaming: index 0 gives 8-sample frames, index 5 gives 256.
                framesize = 1 << (FrameSizeBox1.SelectedIndex + 3)

                Try
                    ' Falls back to the full sample rate when the record range cannot be read as a
                    ' number.
                    span = RecordRangeBox.Text * MHz
                Catch
                    span = sr
                End Try
                f1 = cf - span / 2
                f2 = cf + span / 2

                ' When the passband exceeds the sample rate, only a status message is shown; no
                ' device is created and no exception is raised.
                If (rfbw / kHz > sr / MHz) Then
                    StatusText.Text = sprintf("%s.Integrate - rf passband (%4.2f MHz) > sample rate (%4.2f MHz)", Me.GetType.Name, rfbw / kHz, sr / MHz)
                Else
                    'configure circular buffer controls
                    device = New SDRPlay(cf, rfbw, sr, framesize, AddressOf statustextcallback)
                    device.GainReduction = gr
                    device.Offset = offset
                    device.RSSScale = RSSScaleBox.Text
                    device.TrigThreshold = triggerthreshold
                    device.backgroundaveragecount = backgroundaveragecount
                    ' This is the circular buffer length in I/Q frames. For 10 s at 12 MHz with
                    ' 256-sample frames it gives 468,750.
                    device.StreamingDuration = CLng(Integraterecordtime * device.SampleRate / framesize) 'duration in I/Q frames
                    ' Integrating uses the Log scale and Window function menu items; streaming
                    ' reads the Stream windowing item, which the menu handlers keep in step with
                    ' them.
                    device.LogScale = LogScaleMenuItem.Checked
                    device.winflag = WindowFunctionMenuItem.Checked
                    device.statuscallback = AddressOf statustextcallback

                    bgcolor = IntegrateButton.BackColor
                    IntegrateButton.BackColor = Color.Yellow
                    ' The integrating sink list has three entries, RSS first, unlike the two-entry
                    ' streaming list.
                    Select Case IntDataSinkBox.SelectedIndex
                        Case 0
                            sinktype = DataSinkType.RSS
                        Case 1
                            sinktype = DataSinkType.SPS
                        Case 2
                            sinktype = DataSinkType.File
                    End Select

                    Try
                        device.winflag = WindowFunctionMenuItem.Checked
                        ' Blocks until integration ends. stopflag, pfb and bgs are read from the
                        ' form's fields when the call is made, and the integration time text is
                        ' passed as typed.
                        device.Integrating(IntTimeBox.Text, f1, f2, stopflag, pfb, bgs, Integraterecordtime, sinktype, IntegrateDataPath, FilterTapsPath)
                        StatusText.Text = "Done."
                    Catch ex As Exception
                        StatusText.Text = Me.GetType.Name + ".Integrate - " & ex.Message
                    End Try

                    ' Only reached when Integrating returns or throws, keeping the last gain and
                    ' offset.
                    offset = device.Offset
                    gr = device.GainReduction
                    device = Nothing
                End If
            Catch ex As Exception
                StatusText.Text = Me.GetType.Name + ".Integrate - " & ex.Message
            End Try

            IntegrateButton.BackColor = bgcolor
            StreamingButton.Enabled = True
            ' Both the menu tick and bgs are cleared after each run.
            BackgroundSubtractionToolStripMenuItem.Checked = False
            bgs = False
            ' Also covers the path where the passband check failed and no device was built.
            device = Nothing
            stopflag = False
            integratebusy = False
        Else 'already integrating
            stopflag = Not stopflag
        End If
    End Sub

    ''' <summary>
    ''' Reads one value per tag from the text, each in its own Try, so a missing or bad tag leaves
    ''' that setting as it was. It returns the loaded file name, or filelast when cancelled, missing
    ''' or refused during a run.
    ''' </summary>
    Function loadconfig(Optional ByVal filename As String = Nothing) As String
        'load configuration from file
        Dim configstring As String

        ' Loading is refused while a device exists, so a running acquisition cannot have its
        ' controls changed under it.
        If (device Is Nothing) Then 'no instance is running
            If String.IsNullOrEmpty(filename) Then
                Dim dlg As New OpenFileDialog
                dlg.CheckFileExists = True
                dlg.Filter = "Config files|*.config"
                dlg.Title = "Load configuration"
                ' On Cancel, FileName stays empty, and the check below returns filelast.
                dlg.ShowDialog()
                filename = dlg.FileName
            End If

            If Not String.IsNullOrEmpty(filename) AndAlso _
            My.Computer.FileSystem.FileExists(filename) Then
                configstring = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.UTF8)

                'get center frequency
                Try
                    ' The third argument of XMLTag is passed as False for every tag.
                    CenterFrequencyBox.Text = XMLTag(configstring, "centerfrequency", False)
                Catch
                End Try

                'get RF bandwidth
                Try
                    ' Must come before record range: changing the bandwidth index rewrites
                    ' RecordRangeBox, and the loaded record range below then replaces that value.
                    RFBandwidthBox.SelectedIndex = XMLTag(configstring, "rfbandwidth", False)
                Catch
                End Try

                'get sample rate
                Try
                    SampleRateBox.Text = XMLTag(configstring, "samplerate", False)
                Catch
                End Try

                'get framesize
                Try
                    FrameSizeBox1.SelectedIndex = XMLTag(configstring, "framesize", False)
                Catch
                End Try

                'get span
                Try
                    RecordRangeBox.Text = XMLTag(configstring, "recordrange", False)
                Catch
                End Try

                'get polyphase filter bank flag
                Try
                    ' Stored as the opposite of the saved flag, because the click call below flips
                    ' it back. A saved True becomes False here, then True again, with pfb set and
                    ' the window function cleared.
                    PolyphaseFilterBankToolStripMenuItem.Checked = Not CBool(XMLTag(configstring, "filterbank", False))
                Catch
                End Try
                ' Called even when the read failed, so the current filter bank tick is inverted in
                ' that case.
                PolyphaseFilterBankToolStripMenuItem_Click(Nothing, Nothing)

                'get RSSScale
                Try
                    RSSScaleBox.Text = XMLTag(configstring, "rssscale", False)
                Catch
                End Try

                'get integration time
                Try
                    IntTimeBox.Text = XMLTag(configstring, "integrationtime", False)
                Catch
                End Try

                'get offset
                Try
                    ' Only the fields are changed here; the labels are refreshed from them just
                    ' below.
                    offset = CDbl(XMLTag(configstring, "offset", False))
                Catch
                End Try

                'get gain reduction
                Try
                    gr = CInt(XMLTag(configstring, "gainreduction", False))
                Catch
                End Try

                Try
                    GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
                Catch
                End Try
                Try
                    OffsetLabel.Text = sprintf("%-3.1f", offset)
                Catch
                End Try

                Try
                    OffsetIncrementBox.Text = XMLTag(configstring, "offsetincrement", False)
                Catch
                End Try

                'get spectrum output directory (streaming)
                Try
                    StreamingDataPath = XMLTag(configstring, "streamingdatapath", False)
                Catch
                End Try

                'get spectrum output directory (integration)
                Try
                    IntegrateDataPath = XMLTag(configstring, "integratedatapath", False)
                Catch
                End Try

                'get filter taps path
                Try
                    FilterTapsPath = XMLTag(configstring, "filtertapspath", False)
                Catch
                End Try

                'get observatory path
                Try
                    ' Only stored here. SPSWriter.obs is built from it once at Load, and later
                    ' changes reach SPSWriter through the observatory info menu.
                    observatorypath = XMLTag(configstring, "observatorypath", False)
                Catch
                End Try

                'get stream data sink
                Try
                    StrDataSinkBox.SelectedIndex = XMLTag(configstring, "strdatasinkbox", False)
                Catch
                End Try

                'get integrate data sink
                Try
                    IntDataSinkBox.SelectedIndex = XMLTag(configstring, "intdatasinkbox", False)
                Catch
                End Try

                'get log scale
                Try
                    LogScaleMenuItem.Checked = XMLTag(configstring, "logscale", False)
                Catch
                    ' A missing or unreadable flag turns log scale off rather than keeping its
                    ' current state.
                    LogScaleMenuItem.Checked = False
                End Try
                ' The streaming and integrating menus share one log scale setting, so the stream
                ' item is copied from the main one.
                StreamLogScaleMenuItem.Checked = LogScaleMenuItem.Checked

                'get window function
                Try
                    WindowFunctionMenuItem.Checked = XMLTag(configstring, "windowfunction", False)
                Catch
                    WindowFunctionMenuItem.Checked = False
                End Try
                ' The stream windowing item mirrors the main window function item.
                StreamWindowingMenuItem.Checked = WindowFunctionMenuItem.Checked

                'get background averaging and subtraction
                Try
                    ' The menu tick is set only when the read succeeds, so the two stay equal.
                    bgs = XMLTag(configstring, "backgroundaverageenable", False)

                    BackgroundSubtractionToolStripMenuItem.Checked = bgs
                Catch
                End Try

                'get trigger threshold
                Try
                    triggerthreshold = XMLTag(configstring, "trigthreshold", False)
                    TriggerThresholdMenuItem.Text = sprintf("Trigger threshold %3.1f", triggerthreshold)
                Catch
                End Try

                'get background count for averaging background spectra
                Try
                    ' Read as Single and then rounded, so a stored value like 10.0 still loads.
                    backgroundaveragecount = CInt(CSng(XMLTag(configstring, "backgroundaveragecount", False)))
                    BackgroundCountMenuItem.Text = sprintf("Background average %d", backgroundaveragecount)
                Catch
                End Try

                'get streaming record time
                Try
                    Streamingrecordtime = CSng(XMLTag(configstring, "streamingrecordtime", False))
                    StreamingRecordTimeToolStripMenuItem.Text = sprintf("Streaming record time %4.2f s", Streamingrecordtime)
                Catch
                End Try

                'get integrating record time
                Try
                    Integraterecordtime = CSng(XMLTag(configstring, "integraterecordtime", False))
                    IntegrateRecordTimeToolStripMenuItem.Text = sprintf("Integrate record time %4.2f s", Integraterecordtime)
                Catch
                End Try

                StatusText.Text = "Configuration loaded."
                ' Shows the form's type name and the file name in the title bar.
                Me.Text = sprintf("%s - %s", Me.GetType.Name, My.Computer.FileSystem.GetName(filename))
                Return filename
            Else
                ' Keeps the previous file name when the dialog was cancelled or the file is gone.
                Return filelast
            End If
        Else
            StatusText.Text = "Acquisition must be closed to load a configuration."
            Return filelast
        End If
    End Function

    ''' <summary>
    ''' Builds one XMLEnclose line per setting and writes them all at once. It returns the file
    ''' name, or filelast if no name was given or chosen. Unlike loading, saving is allowed during a
    ''' run.
    ''' </summary>
    Function saveconfig(Optional ByVal filename As String = Nothing) As String
        'save receiver configuration
        Dim configstring = ""

        If String.IsNullOrEmpty(filename) Then
            Dim dlg As New SaveFileDialog
            dlg.CheckFileExists = True
            dlg.Filter = "config files|*.config"
            dlg.Title = "Save configuration"
            dlg.CheckFileExists = False
            dlg.AddExtension = True
            ' With AddExtension set, a name typed without an extension gets the filter's .config.
            dlg.ShowDialog()
            filename = dlg.FileName
        End If

        ' Tag names written here must match those read in loadconfig, one tag per line. The file
        ' is written as UTF-8, so paths keep characters outside ASCII.
        If Not String.IsNullOrEmpty(filename) Then
            'append center frequency
            configstring += XMLEnclose(CenterFrequencyBox.Text, "centerfrequency") + vbCrLf

            'append RF bandwidth
            configstring += XMLEnclose(RFBandwidthBox.SelectedIndex.ToString, "rfbandwidth") + vbCrLf

            'append sample rate
            configstring += XMLEnclose(SampleRateBox.Text, "samplerate") + vbCrLf

            'append frame size
            configstring += XMLEnclose(FrameSizeBox1.SelectedIndex.ToString, "framesize") + vbCrLf

            'append integration time
            configstring += XMLEnclose(IntTimeBox.Text, "integrationtime") + vbCrLf

            'append span
            configstring += XMLEnclose(RecordRangeBox.Text, "recordrange") + vbCrLf

            'append poly-phase filter bank flag
            configstring += XMLEnclose(PolyphaseFilterBankToolStripMenuItem.Checked.ToString, "filterbank") + vbCrLf

            'append offset
            configstring += XMLEnclose(offset.ToString, "offset") + vbCrLf

            'append gain reduction
            configstring += XMLEnclose(gr.ToString, "gainreduction") + vbCrLf

            'append RSSScale
            configstring += XMLEnclose(RSSScaleBox.Text, "rssscale") + vbCrLf

            'append trigger threshold
            configstring += XMLEnclose(triggerthreshold.ToString, "trigthreshold") + vbCrLf

            'offset increment
            configstring += XMLEnclose(OffsetIncrementBox.Text, "offsetincrement") + vbCrLf

            'background subtraction flag
            configstring += XMLEnclose(bgs.ToString, "backgroundaverageenable") + vbCrLf

            'background average count
            configstring += XMLEnclose(backgroundaveragecount.ToString, "backgroundaveragecount") + vbCrLf

            'streaming record time (seconds)
            configstring += XMLEnclose(Streamingrecordtime.ToString, "streamingrecordtime") + vbCrLf

            'integrating record time (seconds)
            configstring += XMLEnclose(Integraterecordtime.ToString, "integraterecordtime") + vbCrLf

            'append streaming datapath
            configstring += XMLEnclose(StreamingDataPath, "streamingdatapath") + vbCrLf

            'append integrating datapath
            configstring += XMLEnclose(IntegrateDataPath, "integratedatapath") + vbCrLf

            'append filter taps path
            configstring += XMLEnclose(FilterTapsPath, "filtertapspath") + vbCrLf

            'append observatory path
            configstring += XMLEnclose(observatorypath, "observatorypath") + vbCrLf

            'append stream data sink
            configstring += XMLEnclose(StrDataSinkBox.SelectedIndex.ToString, "strdatasinkbox") + vbCrLf

            'append integrate data sink
            configstring += XMLEnclose(IntDataSinkBox.SelectedIndex.ToString, "intdatasinkbox") + vbCrLf

            'append display/stream log scale
            configstring += XMLEnclose(LogScaleMenuItem.Checked.ToString, "logscale") + vbCrLf

            'WindowFuntion
            configstring += XMLEnclose(WindowFunctionMenuItem.Checked.ToString, "windowfunction") + vbCrLf

            'write configuration file (xml)
            My.Computer.FileSystem.WriteAllText(filename, configstring, False, System.Text.Encoding.UTF8)
            ' The file and title are updated only after the whole text is written.
            StatusText.Text = "Configuation saved."
            Me.Text = sprintf("%s - %s", Me.GetType.Name, My.Computer.FileSystem.GetName(filename))
            Return filename
        Else
            Return filelast
        End If
    End Function

    'loads the sdr receiver configuration
    Private Sub LoadConfToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LoadConfToolStripMenuItem.Click
        ' Always opens the dialog, because no file name is passed.
        filelast = loadconfig()
    End Sub

    'saves the sdr receiver configuration
    Private Sub SaveConfToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveConfToolStripMenuItem.Click
        ' Saves straight to the last file. If none has been loaded or saved yet, filelast is
        ' Nothing and the dialog opens.
        filelast = saveconfig(filelast)
    End Sub

    Private Sub SaveAsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAsMenuItem.Click
        ' Always asks for a name, and the chosen file becomes filelast.
        filelast = saveconfig()
    End Sub

    Private Sub SDRPlayTest_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        'save last configuration on close, and ask a running acquisition to stop
        saveconfig(My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CurrentDirectory, "ReceiverLast.config"))
        ' Runs after the save, so the written config still reflects the live device values copied
        ' back into the fields only up to the last completed run.
        If device IsNot Nothing Then stopflag = True
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        'close the form, asking a running acquisition to stop
        If device IsNot Nothing Then stopflag = True
        ' Close raises FormClosed, which saves ReceiverLast.config.
        Me.Close()
    End Sub

    Private Sub GainUpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GainUpButton.Click
        'increase device gain reduction
        If Not device Is Nothing Then 'increase device gain
            ' Changes the live device first and then reads back the value the device holds, so gr
            ' and the label show what the device accepted.
            device.GainReduction += 1
            gr = device.GainReduction
            GainReductionBox.Text = sprintf("Gain reduction (%d)", device.GainReduction)
        Else
            gr += 1 'device does not exist
            GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
        End If
    End Sub

    Private Sub GainDownButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GainDownButton.Click
        'decrease device gain reduction
        If Not device Is Nothing Then
            ' Clamped at zero: from 0, a click leaves 0.
            device.GainReduction = Math.Max(0, device.GainReduction - 1)
            gr = device.GainReduction
            GainReductionBox.Text = sprintf("Gain reduction (%d)", device.GainReduction)
        Else
            gr = Math.Max(0, gr - 1)
            GainReductionBox.Text = sprintf("Gain reduction (%d)", gr)
        End If
    End Sub

    Private Sub OffsetUpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OffsetUpButton.Click
        'increase device DC offset
        Try
            If Not device Is Nothing Then
                ' The increment text is converted implicitly. Text that is not a number raises
                ' InvalidCastException, which is caught below and leaves the offset unchanged.
                device.Offset += OffsetIncrementBox.Text
                ' Shown with one decimal: 0.1 plus an increment of 0.5 shows "0.6".
                OffsetLabel.Text = sprintf("%-3.1f", device.Offset)
            Else
                ' Without a device only the field changes, and the next run passes it to the new
                ' device.
                offset += OffsetIncrementBox.Text
                OffsetLabel.Text = sprintf("%-3.1f", offset)
            End If
        Catch ex As InvalidCastException
            StatusText.Text = Me.GetType.Name + ".OffsetUpButton_click - " & ex.Message
        End Try
    End Sub

    Private Sub OffsetDownButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OffsetDownButton.Click
        'decrease device dC offset
        Try
            If Not device Is Nothing Then
                ' Same conversion and error handling as the up button, subtracting instead of
                ' adding.
                device.Offset -= OffsetIncrementBox.Text
                OffsetLabel.Text = sprintf("%-3.1f", device.Offset)
            Else
                offset -= OffsetIncrementBox.Text
                OffsetLabel.Text = sprintf("%-3.1f", offset)
            End If
        Catch ex As InvalidCastException
            StatusText.Text = Me.GetType.Name + ".OffsetDownButton_click - " & ex.Message
        End Try
    End Sub

    Private Sub RSSScaleBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles RSSScaleBox.KeyPress
        'if press return then update RSS scale factor
        If (e.KeyChar = ControlChars.Cr AndAlso Not device Is Nothing) Then
            device.RSSScale = RSSScaleBox.Text
        End If
    End Sub

    Private Sub TriggerThresholdMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TriggerThresholdMenuItem.Click
        ' InputBox returns an empty string on Cancel, which the check below treats as no change.
        Dim h As String = InputBox("Stream trigger threshold", "Stream", triggerthreshold.ToString)

        If (h <> "") AndAlso IsNumeric(h) Then
            ' IsNumeric has already passed, so the implicit conversion to Single succeeds.
            triggerthreshold = h
            TriggerThresholdMenuItem.Text = sprintf("Trigger threshold %3.1f", triggerthreshold)

            If Not device Is Nothing Then device.TrigThreshold = triggerthreshold
        End If
    End Sub

    Private Sub BackgroundCountMenuItem_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles BackgroundCountMenuItem.Click
        Dim h As String = InputBox("Background average count", "Integrate", backgroundaveragecount.ToString)

        If (h <> "") AndAlso IsNumeric(h) Then
            ' Rounded to a whole count, so 2.5 gives 2 and 3.5 gives 4 under CInt's
            ' round-half-to-even.
            backgroundaveragecount = CInt(CSng(h))
            BackgroundCountMenuItem.Text = sprintf("Background average %d", backgroundaveragecount)

            ' A live device gets the new count at once; otherwise it is applied at the next run.
            If Not device Is Nothing Then device.backgroundaveragecount = backgroundaveragecount
        End If
    End Sub

    Private Sub StreamingRecordTimeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StreamingRecordTimeToolStripMenuItem.Click
        Dim h As String = InputBox("StreamingRecordTime", "Streaming", Streamingrecordtime.ToString)

        If (h <> "") AndAlso IsNumeric(h) Then
            Streamingrecordtime = CSng(h)
            StreamingRecordTimeToolStripMenuItem.Text = sprintf("Streaming record time %4.2f s", Streamingrecordtime)

            ' Converts the seconds into the device's units using its SampleRate and N.
            If Not device Is Nothing Then device.StreamingDuration = CLng(Streamingrecordtime * device.SampleRate / device.N)
        End If
    End Sub

    Private Sub StreamingDataPathToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StreamingDataPathToolStripMenuItem.Click
        Dim h As New FolderBrowserDialog

        'set current path
        h.SelectedPath = StreamingDataPath
        h.Description = "Path for streaming data"
        ' The dialog result is not checked, so on Cancel SelectedPath still holds the path set
        ' above.
        h.ShowDialog()

        StreamingDataPath = h.SelectedPath
    End Sub

    ''' <summary>
    ''' Same pattern as the other folder pickers: the current path is shown first and whatever
    ''' SelectedPath holds afterwards is kept.
    ''' </summary>
    Private Sub IntegrateDataPathToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim h As New FolderBrowserDialog

        'set current integrate path
        h.SelectedPath = IntegrateDataPath
        h.Description = "Path for integrated data"
        h.ShowDialog()

        IntegrateDataPath = h.SelectedPath
    End Sub

    Private Sub IntegrateRecordTimeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles IntegrateRecordTimeToolStripMenuItem.Click
        Dim h As String = InputBox("IntegrateRecordTime", "Integrate", Integraterecordtime.ToString)

        If (h <> "") AndAlso IsNumeric(h) Then
            Integraterecordtime = CSng(h)
            IntegrateRecordTimeToolStripMenuItem.Text = sprintf("Integrate record time %4.2f s", Integraterecordtime)

            ' Same conversion as the streaming record time, applied to the live device.
            If Not device Is Nothing Then device.StreamingDuration = CLng(Integraterecordtime * device.SampleRate / device.N)
        End If
    End Sub

    Private Sub FilterTapsPathToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterTapsPathToolStripMenuItem.Click
        Dim h As New FolderBrowserDialog

        'set current filter taps path
        h.SelectedPath = FilterTapsPath
        h.Description = "Path for filter taps"
        h.ShowDialog()

        FilterTapsPath = h.SelectedPath
    End Sub

    Private Sub TriggerEventButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TriggerEventButton.Click
        If device IsNot Nothing Then
            ' Each click flips the device's trigger flag; without a device the click does nothing.
            device.circbufTriggerFlag = Not device.circbufTriggerFlag
        End If
    End Sub

    Private Sub BackgroundSubtractionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BackgroundSubtractionToolStripMenuItem.Click
        ' The menu tick and bgs are kept equal, and bgs is read when the next integrating run
        ' starts.
        BackgroundSubtractionToolStripMenuItem.Checked = Not BackgroundSubtractionToolStripMenuItem.Checked
        bgs = BackgroundSubtractionToolStripMenuItem.Checked
    End Sub

    Private Sub PolyphaseFilterBankToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PolyphaseFilterBankToolStripMenuItem.Click
        PolyphaseFilterBankToolStripMenuItem.Checked = Not PolyphaseFilterBankToolStripMenuItem.Checked
        pfb = PolyphaseFilterBankToolStripMenuItem.Checked
        ' Enabling the filter bank clears the window function, and disabling it leaves the window
        ' function as it was.
        WindowFunctionMenuItem.Checked = WindowFunctionMenuItem.Checked And Not pfb
        If (device IsNot Nothing) Then
            device.winflag = WindowFunctionMenuItem.Checked
        End If
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        MsgBox("SDRPlay controller" + vbCrLf + _
               "Controls the SDRPlay receiver and feeds data to Radio Sky Spectrograph." + vbCrLf + _
               "J. Example" + vbCrLf + _
               "5/2016", MsgBoxStyle.OkOnly, "SDRPlay")
    End Sub

    ''' <summary>
    ''' Writes the selected passband in MHz with three decimals into the record range. Index 3 gives
    ''' "1.536", so every bandwidth change resets the span to the full passband.
    ''' </summary>
    Private Sub RFBandwidthBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RFBandwidthBox.SelectedIndexChanged
        Dim w As Double

        Select Case RFBandwidthBox.SelectedIndex
            Case 0
                w = 0.2
            Case 1
                w = 0.3
            Case 2
                w = 0.6
            Case 3
                w = 1.536
            Case 4
                w = 5.0
            Case 5
                w = 6.0
            Case 6
                w = 7.0
            Case 7
                w = 8.0
        End Select

        ' With no case matched, w stays 0 and the span becomes "0.000".
        RecordRangeBox.Text = sprintf("%5.3f", w)
    End Sub

    ''' <summary>
    ''' Stores the folder used as IntegrateDataPath for integrating output. It is kept even if the
    ''' dialog is cancelled.
    ''' </summary>
    Private Sub IntegrateDataPathMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IntegrateDataPathMenuItem.Click
        Dim h As New FolderBrowserDialog

        'set current integrate path
        h.SelectedPath = IntegrateDataPath
        h.Description = "Path for integrate data"
        h.ShowDialog()

        IntegrateDataPath = h.SelectedPath
    End Sub

    Private Sub ObservatoryInfoMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ObservatoryInfoMenuItem.Click
        ' Observatory data is refreshed only when neither mode is running.
        If (Not streamingbusy AndAlso Not integratebusy) Then
            SPSWriter.UpdateObservatoryData(observatorypath)
        End If
    End Sub

    Private Sub ObservatoryPathMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ObservatoryPathMenuItem.Click
        Dim h As New FolderBrowserDialog

        'set current observatory path
        h.SelectedPath = observatorypath
        h.Description = "Path for observatory data files"
        h.ShowDialog()

        ' Also stored on Cancel. The new path reaches SPSWriter only through the observatory info
        ' menu, or at the next start through the config.
        observatorypath = h.SelectedPath
    End Sub

    Private Sub LogScaleMenuItem_Click(sender As Object, e As EventArgs) Handles LogScaleMenuItem.Click
        LogScaleMenuItem.Checked = Not LogScaleMenuItem.Checked
        ' Both log scale items are toggled together, so either menu shows the same state.
        StreamLogScaleMenuItem.Checked = LogScaleMenuItem.Checked
        If device IsNot Nothing Then device.LogScale = LogScaleMenuItem.Checked
    End Sub

    Private Sub StreamLogScaleMenuItem_Click(sender As Object, e As EventArgs) Handles StreamLogScaleMenuItem.Click
        StreamLogScaleMenuItem.Checked = Not StreamLogScaleMenuItem.Checked
        LogScaleMenuItem.Checked = StreamLogScaleMenuItem.Checked
        ' Mirror of LogScaleMenuItem_Click for the streaming menu.
        If device IsNot Nothing Then device.LogScale = StreamLogScaleMenuItem.Checked
    End Sub

    Private Sub WindowFunctionMenuItem_Click(sender As Object, e As EventArgs) Handles WindowFunctionMenuItem.Click
        WindowFunctionMenuItem.Checked = Not WindowFunctionMenuItem.Checked
        StreamWindowingMenuItem.Checked = WindowFunctionMenuItem.Checked
        If (device IsNot Nothing) Then
            device.winflag = WindowFunctionMenuItem.Checked
        End If
        ' Turning the window function on clears the filter bank; turning it off leaves pfb
        ' unchanged.
        pfb = pfb And Not WindowFunctionMenuItem.Checked
        PolyphaseFilterBankToolStripMenuItem.Checked = pfb
    End Sub

    Private Sub StreamWindowingMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StreamWindowingMenuItem.Click
        StreamWindowingMenuItem.Checked = Not StreamWindowingMenuItem.Checked
        WindowFunctionMenuItem.Checked = StreamWindowingMenuItem.Checked
        If (device IsNot Nothing) Then
            device.winflag = StreamWindowingMenuItem.Checked
        End If
        ' Same exclusion as WindowFunctionMenuItem_Click, starting from the streaming menu item.
        pfb = pfb And Not StreamWindowingMenuItem.Checked
        PolyphaseFilterBankToolStripMenuItem.Checked = pfb
    End Sub

#Region "Multi-thread status"
    ''' <summary>
    ''' Signature used to send the status text back to this method on the form's thread.
    ''' </summary>
    Public Delegate Sub changecontroltextdelegate(text As String)

    Public Sub statustextcallback(s As String)
        'this procedure displays a message in the TextBox onscreen text display for function SDRPlay.Streaming.
        'Since Streaming() runs in its own thread, it must call an  instance of this procedure which has
        'been passed to it by the main form to display the status message.  See
        'MultiThreading Using Delegates for the protocls on this.
        If Me.InvokeRequired Then 'true if statustextcallback and the main form are executing on different threads. True in this case.
            ' Invoke blocks the calling thread until the form's thread has run this method again,
            ' where InvokeRequired is False and the text is set.
            Me.Invoke(New changecontroltextdelegate(AddressOf statustextcallback), s)
        Else 'this conditional structure would be used if statustextcallback were called from the main thread
            StatusText.Text = s
        End If
    End Sub
#End Region
End Class
