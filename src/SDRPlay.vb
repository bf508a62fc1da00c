Imports System.Runtime.InteropServices
Imports SDRPlayTest.RSS


''' <summary>
''' Wraps the SDRplay mir_sdr API through P/Invoke. Calls return a mir_sdr_ErrT code, which is
''' checked against mir_sdr_Success.
''' </summary>
Public Class SDRPlay
    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_SetParam", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_SetParam(ParameterId As Integer, value As Integer) As mir_sdr_ErrT
    End Function

    ''' <summary>
    ''' Gain reduction is in dB and both rates are in MHz. samplesPerPacket is written back by the
    ''' API.
    ''' </summary>
    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_Init", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_Init(gRdB As Integer, fsMHz As Double, rfMHz As Double, bwType As mir_sdr_Bw_MHzT, ifType As mir_sdr_If_kHzT, ByRef samplesPerPacket As Integer) As mir_sdr_ErrT
    End Function

    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_SetDcMode", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_SetDcMode(dcCal As DCOffsetCorrectionMode, speedup As EnableDisable) As mir_sdr_ErrT
    End Function

    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_SetDcTrackTime", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_SetDcTrackTime(trackTime As Integer) As mir_sdr_ErrT
    End Function

    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_ReadPacket", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_ReadPacket(xi() As Short, xq() As Short, ByRef firstSampleNum As UInteger, ByRef grChanged As Integer, ByRef rfChanged As Integer, ByRef fsChanged As Integer) As mir_sdr_ErrT
    End Function

    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_Uninit", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_Uninit() As mir_sdr_ErrT
    End Function

    <DllImport("mir_sdr_api.dll", EntryPoint:="mir_sdr_SetGr", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function mir_sdr_SetGr(gRdb As Integer, [abs] As GRRelAbs, syncUpdate As GRUpdate) As mir_sdr_ErrT
    End Function

    Public frequency As Double
    Public rfBW As mir_sdr_Bw_MHzT
    Public SampleRate As Double
    ''' <summary>
    ''' Zero-IF is the IF mode passed to Init unless changed before construction.
    ''' </summary>
    Public ifBW As mir_sdr_If_kHzT = mir_sdr_If_kHzT.mir_sdr_IF_Zero
    Public N As Integer
    Private N2 As Integer
    Public Enum DataSinkType
        None
        File
        RSS
        SPS
        FITS
    End Enum
    ''' <summary>
    ''' Members are passed as their integer values, so the order must stay disable 0, enable 1,
    ''' reset 2.
    ''' </summary>
    Public Enum EnableDisable
        disable
        enable
        reset
    End Enum
    Public Enum GainMapSettings
        defaultset
        newset
    End Enum
    Public Enum GRRelAbs
        relative
        absolute
    End Enum
    Public Enum GRUpdate
        immediate
        synchronous
    End Enum
    ''' <summary>
    ''' Passed to mir_sdr_SetDcMode by position, so reordering members changes the mode sent.
    ''' </summary>
    Public Enum DCOffsetCorrectionMode
        staticmode
        periodic6ms
        periodic12ms
        periodic24ms
        oneshot
        continuous
    End Enum
    Public Enum mode
        streaming
        integrating
    End Enum
    ''' <summary>
    ''' These values mirror the API's return codes and must keep their numbers.
    ''' </summary>
    Public Enum mir_sdr_ErrT
        mir_sdr_Success = 0   ' Success
        mir_sdr_Fail = 1  ' Fail 
        mir_sdr_InvalidParam = 2  ' Invalid parameter 
        mir_sdr_OutOfRange = 3  ' Out of range 
        mir_sdr_GainUpdateError = 4 ' Gain update error 
        mir_sdr_RfUpdateError = 5 ' RF update error 
        mir_sdr_FsUpdateError = 6 ' FS update error 
        mir_sdr_HwError = 7  ' Hardware error 
        mir_sdr_AliasingError = 8 ' Aliasing error 
        mir_sdr_AlreadyInitialised = 9 ' Functionality already initialised 
        mir_sdr_NotInitialised = 10 ' Functionality not yet initialised 
    End Enum
    Public Enum mir_sdr_If_kHzT
        mir_sdr_IF_Zero = 0
        mir_sdr_IF_0_450 = 450
        mir_sdr_IF_1_620 = 1620
        mir_sdr_IF_2_048 = 2048
    End Enum
    ''' <summary>
    ''' Values are in kHz, so 1536 means 1.536 MHz.
    ''' </summary>
    Public Enum mir_sdr_Bw_MHzT
        mir_sdr_BW_0_200 = 200
        mir_sdr_BW_0_300 = 300
        mir_sdr_BW_0_600 = 600
        mir_sdr_BW_1_536 = 1536
        mir_sdr_BW_5_000 = 5000
        mir_sdr_BW_6_000 = 6000
        mir_sdr_BW_7_000 = 7000
        mir_sdr_BW_8_000 = 8000
    End Enum

    Public Enum mir_sdr_JavaReqT
        mir_sdr_GetFd = 0
        mir_sdr_FreeFd
        mir_sdr_DevNotFound
        mir_sdr_DevRemoved
    End Enum

    Public Enum mir_sdr_TransferModeT
        mir_sdr_ISOCH = 0
        mir_sdr_BULK
    End Enum

    Public r As mir_sdr_ErrT
    Public recordindexstart As Integer
    Public recordindexend As Integer
    Public k As Integer = 1
    Public samplesperpacket As Integer
    Public datasink As DataSinkType
    ''' <summary>
    ''' Releases the API state when called.
    ''' </summary>
    Public Sub Finalize()
        mir_sdr_Uninit()
        MyBase.Finalize()
    End Sub

    Public Delegate Sub changecontroltextdelegate(text As String)

    Public Sub New(frequencyin As Double, bw As mir_sdr_Bw_MHzT, samplerateval As Double, framesize As Integer, Optional scb As changecontroltextdelegate = Nothing)
        frequency = frequencyin
        rfBW = bw
        SampleRate = samplerateval
        statuscallback = scb
        ' Clears any session left open, so Init does not return mir_sdr_AlreadyInitialised.
        mir_sdr_Uninit()
        N = framesize
        ' Twice the frame size, so 1024 gives 2048.
        N2 = N << 1
        ' Frequencies are held in Hz and divided by MHz for the API, so 1420400000 Hz becomes
        ' 1420.4. This first Init only checks that the device opens.
        r = mir_sdr_Init(GainReduction, SampleRate / MHz, frequency / MHz, bw, ifBW, samplesperpacket)

        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Throw New ArgumentException(sprintf("SDRPlay.constructor - Failed to open SDRplay RSP device, %s.", r.ToString()))
        End If
        mir_sdr_Uninit()

        ' Set the GainMap to the 'new' setting, to avoid any jumps in gain caused by using the 'legacy' mode
        GainMap = GainMapSettings.newset

        ' Now LNA + GR settings are done differently, so set the LNA and GR separately now.
        LNA = EnableDisable.disable
        ' Re-initialised after GainMap and LNA are set, and GainMap must come first because the
        ' LNA setter throws unless it is newset. samplesperpacket is taken from this call.
        r = mir_sdr_Init(GainReduction, SampleRate / MHz, frequency / MHz, bw, ifBW, samplesperpacket)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Throw New ArgumentException("SDRPlay.run - Failed to open SDRplay RSP device.")
        End If
        mir_sdr_SetDcMode(DCOffsetCorrectionMode.oneshot, EnableDisable.disable)
        mir_sdr_SetDcTrackTime(63)
    End Sub
    Public Offset As Double = 0.1
    Public RSSScale As Double = 1
    Private Const c As ColorRes = ColorRes.twelvebit
    Public TrigThreshold As Single = 0
    Public backgroundaveragecount As Integer = 10
    Private spec As SpectralProcessing
    Private windowflag As Boolean
    Public StreamingDuration As Long = 40000
    Public circbufTriggerFlag As Boolean = False
    Public LogScale As Boolean = False
    ''' <summary>
    ''' These are unit divisors. MHz converts the Hz fields for mir_sdr_Init.
    ''' </summary>
    Private Shared percent As Double = 100.0
    Private Shared MHz As Double = 1000000.0
    Public statuscallback As changecontroltextdelegate
    Public dcc As EnableDisable = EnableDisable.disable
    Public Property DCCorrection As EnableDisable
        Get
            Return dcc
        End Get
        Set(acMode As EnableDisable)
            ' Values outside the three members are ignored. Reset leaves dcc unchanged, so the
            ' getter still reports the last enable or disable.
            Select Case acMode
                Case EnableDisable.enable, EnableDisable.disable
                    dcc = acMode
                    r = mir_sdr_SetParam(102, acMode)  ' DC offset correction
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then
                        Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType().Name, "DCCorrection", r.ToString()))
                    End If
                Case EnableDisable.reset
                    r = mir_sdr_SetParam(104, 0)   ' reset estimated DC offsets
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then
                        Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType().Name, "DCCorrection", r.ToString()))
                    End If
            End Select
        End Set
    End Property

    Public iqc As EnableDisable = EnableDisable.disable
    Public Property IQCorrection As EnableDisable
        Get
            Return iqc
        End Get
        Set(acMode As EnableDisable)
            Select Case acMode
                Case EnableDisable.enable, EnableDisable.disable
                    iqc = acMode
                    r = mir_sdr_SetParam(105, acMode)  ' IQ image correction
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then
                        Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType().Name, "IQCorrection", r.ToString()))
                    End If
                ' Reset leaves iqc unchanged, so the getter keeps the last enable or disable.
                Case EnableDisable.reset
                    ' Will automatically reset at next update if IQ image correction is enabled   
                    r = mir_sdr_SetParam(106, 0)    ' IQ image correction
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then
                        Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType().Name, "IQCorrection", r.ToString()))
                    End If
            End Select
        End Set
    End Property

    Private gm As GainMapSettings = GainMapSettings.defaultset
    Public Property GainMap As GainMapSettings
        Get
            Return gm
        End Get
        Set(gms As GainMapSettings)
            gm = gms
            r = mir_sdr_SetParam(201, gms)   ' GainMap
            If r <> mir_sdr_ErrT.mir_sdr_Success Then
                Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType().Name, "GainMap", r.ToString()))
            End If
        End Set
    End Property

    Private lnavar As EnableDisable
    Public Property LNA As EnableDisable
        Get
            Return lnavar
        End Get
        Set(el As EnableDisable)
            ' Throws without touching the device when GainMap is not newset.
            If Me.gm = GainMapSettings.newset Then  ' LNA setting introduced at start of usage of the 'new' gain map settings, so only change when in this mode
                lnavar = el
                r = mir_sdr_SetParam(202, el)    ' LNA
                If r <> mir_sdr_ErrT.mir_sdr_Success Then
                    Throw New ArgumentException(sprintf("%s.%s - error %s", Me.GetType().Name, "LNA", r.ToString()))
                End If
            Else
                Throw New ArgumentException(sprintf("%s.%s - GainMap must be set to 'new'.", Me.GetType().Name, "LNA"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' 40 dB is the gain reduction passed to Init unless set first.
    ''' </summary>
    Private gr As Integer = 40
    Public Property GainReduction As Integer
        Get
            Return gr
        End Get
        Set(v As Integer)
            ' Sent as absolute with immediate update, so v replaces the current reduction rather
            ' than adding to it.
            ' The stored value changes only when the device takes it.
            r = mir_sdr_SetGr(v, GRRelAbs.absolute, GRUpdate.immediate)
            If r = mir_sdr_ErrT.mir_sdr_Success Then gr = v
        End Set
    End Property

    ''' <summary>
    ''' Converts the kHz enum value to Hz, so mir_sdr_BW_1_536 gives 1536000.
    ''' </summary>
    Public Shared Function bandwidth(x As mir_sdr_Bw_MHzT) As Double
        Return x * 1000.0
    End Function

    Public Property winflag As Boolean
        Get
            ' Once spec exists its flag wins. The field holds the value until then, and the setter
            ' pushes it across.
            If Not spec Is Nothing Then
                Return spec.WindowFlag
            End If
            Return windowflag
        End Get
        Set(v As Boolean)
            windowflag = v
            If Not spec Is Nothing Then
                spec.WindowFlag = windowflag
            End If
        End Set
    End Property

    ''' <summary>
    ''' The loopback port on which Integrating serves the viewer.
    ''' </summary>
    Public Const RSSPort As Integer = 8888
    ''' <summary>
    ''' Spectra in flight in SpectralProcessing; run hands back the one from this many calls
    ''' earlier.
    ''' </summary>
    Private Const threads As Integer = 4
    Private xi(), xq(), iq() As Short
    Private packetpos As Integer

    ''' <summary>
    ''' Fills data with 16-bit I,Q pairs from the device's packets; samples left over in a packet
    ''' start the next call.
    ''' </summary>
    Private Sub ReadSamples(data() As Byte)
        Dim count As Integer = data.Length >> 2, s As Integer = 0, m As Integer
        Dim firstSampleNum As UInteger, grChanged As Integer, rfChanged As Integer, fsChanged As Integer
        If xi Is Nothing OrElse xi.Length <> samplesperpacket Then
            ReDim xi(samplesperpacket - 1), xq(samplesperpacket - 1)
            packetpos = samplesperpacket
        End If
        If iq Is Nothing OrElse iq.Length <> 2 * count Then ReDim iq(2 * count - 1)
        While s < count
            If packetpos = samplesperpacket Then
                mir_sdr_ReadPacket(xi, xq, firstSampleNum, grChanged, rfChanged, fsChanged)
                packetpos = 0
            End If
            m = Math.Min(samplesperpacket - packetpos, count - s)
            For j As Integer = 0 To m - 1
                iq(2 * s) = xi(packetpos) : iq(2 * s + 1) = xq(packetpos)
                s += 1 : packetpos += 1
            Next
        End While
        Buffer.BlockCopy(iq, 0, data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Sets recordindexstart and recordindexend to the frame bins, in frequency order, that
    ''' cover f1 to f2: bin i lies at frequency - SampleRate / 2 + i * SampleRate / N.
    ''' </summary>
    Private Sub SetRecordIndices(f1 As Double, f2 As Double)
        Dim f0 As Double = frequency - SampleRate / 2, df As Double = SampleRate / N
        recordindexstart = Math.Max(0, CInt((f1 - f0) / df))
        recordindexend = Math.Min(N - 1, CInt((f2 - f0) / df))
    End Sub

    ''' <summary>
    ''' Puts a power spectrum of N bins in frequency order and keeps the recorded bins, in dB with
    ''' LogScale.
    ''' </summary>
    Private Sub KeepBins(power() As Double, kept() As Double)
        For i As Integer = 0 To kept.Length - 1
            kept(i) = power((recordindexstart + i + N \ 2) Mod N)
            If LogScale Then kept(i) = RSSBase.dB(kept(i))
        Next
    End Sub

    ''' <summary>
    ''' The frequency in the middle of the recorded bins.
    ''' </summary>
    Private Function RecordCentre() As Double
        Return frequency + ((recordindexstart + recordindexend) / 2 - N \ 2) * SampleRate / N
    End Function

    ''' <summary>
    ''' A writer of the recorded bins, with their centre frequency and span.
    ''' </summary>
    Private Function NewWriter(rows As Integer, circular As Boolean) As SPSWriter
        Dim w As New SPSWriter(rows, recordindexend - recordindexstart + 1, circular, c)
        w.freqcent = RecordCentre()
        w.freqspan = (recordindexend - recordindexstart) * SampleRate / N
        w.dateobs = Now
        Return w
    End Function

    Private Sub ShowStatus(text As String)
        If statuscallback IsNot Nothing Then statuscallback(text)
    End Sub

    Private jobs As Integer, queued() As Double, clock As Stopwatch

    ''' <summary>
    ''' Makes spec with depth jobs in flight, windowing as winflag says.
    ''' </summary>
    Private Sub StartSpectralProcessing(depth As Integer, inttime As Double, Optional tapspath As String = Nothing)
        spec = New SpectralProcessing(N, depth, inttime, k, 4, tapspath)
        spec.WindowFlag = windowflag
        ReDim queued(depth - 1)
        jobs = 0
        clock = Stopwatch.StartNew()
    End Sub

    ''' <summary>
    ''' Hands data to spec and gives back the spectrum queued Latency calls earlier, or Nothing at
    ''' first. SpectralProcessing takes a job to be done one integration time and 30 ms after it is
    ''' queued (waittofinish), so a spectrum is waited for until then.
    ''' </summary>
    Private Function NextSpectrum(data() As Byte, result() As Double, inttime As Double) As Double()
        queued(jobs Mod queued.Length) = clock.Elapsed.TotalSeconds
        jobs += 1
        result = spec.run(data, If(result, New Double(N - 1) {}))
        Dim wait As Double = queued(jobs Mod queued.Length) + inttime + 0.03 - clock.Elapsed.TotalSeconds
        If result IsNot Nothing AndAlso wait > 0 Then Threading.Thread.Sleep(CInt(Math.Ceiling(wait * 1000)))
        Return result
    End Function

    ''' <summary>
    ''' Records until stopflag is set: with SPS each frame becomes one spectrum and every
    ''' StreamingDuration spectra one file; with File the raw I/Q samples go to a new file every
    ''' StreamingDuration frames.
    ''' </summary>
    Public Sub Streaming(ByRef stopflag As Boolean, f1 As Double, f2 As Double, sinktype As DataSinkType, status As ToolStripStatusLabel, path As String)
        ' Enough jobs in flight to cover the 30 ms that each may take, up to 64, since close waits
        ' that long for each.
        Dim depth As Integer = Math.Min(64, Math.Max(threads, CInt(Math.Ceiling(1 + 0.03 * SampleRate / N))))
        Dim data(depth - 1)() As Byte, result() As Double = Nothing
        Dim writer As SPSWriter = Nothing, rows As Long = 0, fid As IO.FileStream = Nothing
        Dim frames As Long = 0, spectra As Long = 0, files As Integer = 0, ticks As Integer = Environment.TickCount
        k = 1
        datasink = sinktype
        SetRecordIndices(f1, f2)
        Dim kept(recordindexend - recordindexstart) As Double
        For j As Integer = 0 To depth - 1 : ReDim data(j)(4 * N - 1) : Next
        If sinktype = DataSinkType.SPS Then
            StartSpectralProcessing(depth, N / SampleRate)
            writer = NewWriter(StreamingDuration, False)
        End If
        Try
            Do Until stopflag
                Dim frame() As Byte = data(frames Mod depth)
                ReadSamples(frame)
                frames += 1
                If sinktype = DataSinkType.File Then
                    If fid Is Nothing Then fid = New IO.FileStream(My.Computer.FileSystem.CombinePath(path, Date.UtcNow.ToString(RSSBase.fileformat & "fff") & ".iq"), IO.FileMode.Create)
                    fid.Write(frame, 0, frame.Length)
                    If frames Mod StreamingDuration = 0 Then fid.Close() : fid = Nothing : files += 1
                Else
                    result = NextSpectrum(frame, result, N / SampleRate)
                    If result IsNot Nothing Then
                        KeepBins(result, kept)
                        writer.spectrum(Offset, RSSScale) = kept
                        spectra += 1 : rows += 1
                        If writer.isfull Then
                            writer.dateend = Now
                            writer.export(Nothing, path)
                            files += 1 : rows = 0
                            writer = NewWriter(StreamingDuration, False)
                        End If
                    End If
                End If
                If Environment.TickCount - ticks > 100 Then
                    status.Text = sprintf("Streaming ... %d frames, %d spectra, %d files written.", frames, spectra, files)
                    Application.DoEvents()
                    ticks = Environment.TickCount
                End If
            Loop
            If rows > 0 Then
                writer.dateend = Now
                writer.export(Nothing, path)
                files += 1
            End If
        Finally
            If fid IsNot Nothing Then fid.Close() : files += 1
            If spec IsNot Nothing Then spec.close()
            mir_sdr_Uninit()
        End Try
        status.Text = sprintf("Streaming stopped: %d frames, %d spectra, %d files written.", frames, spectra, files)
    End Sub

    ''' <summary>
    ''' Integrates spectra of inttime seconds until stopflag is set, and sends them to the viewer
    ''' (RSS), a circular SPSWriter exported at each trigger and at the end (SPS), or a file
    ''' (File).
    ''' </summary>
    Public Sub Integrating(inttime As Double, f1 As Double, f2 As Double, ByRef stopflag As Boolean, pfb As Boolean, bgs As Boolean, recordtime As Double, sinktype As DataSinkType, path As String, tapspath As String)
        k = If(pfb, 4, 1)
        Dim frames As Integer = Math.Max(1, CInt(inttime * SampleRate / N)) + k - 1
        Dim data(threads - 1)() As Byte, result() As Double = Nothing
        Dim server As RSSServer = Nothing, writer As SPSWriter = Nothing, fid As IO.BinaryWriter = Nothing
        Dim spectra As Long = 0, files As Integer = 0, bgn As Integer = 0
        datasink = sinktype
        SetRecordIndices(f1, f2)
        Dim kept(recordindexend - recordindexstart) As Double, background(recordindexend - recordindexstart) As Double
        For j As Integer = 0 To threads - 1 : ReDim data(j)(4 * N * frames - 1) : Next
        StartSpectralProcessing(threads, inttime, tapspath)
        Try
            Select Case sinktype
                Case DataSinkType.RSS
                    server = New RSSServer(RSSPort, kept.Length, SampleRate / N, RecordCentre(), 0, ReceiverType.RTLDongle, c)
                    ShowStatus(sprintf("Waiting for the viewer on port %d ...", RSSPort))
                    server.WaitForConnection(stopflag)
                Case DataSinkType.SPS
                    writer = NewWriter(Math.Max(1, StreamingDuration \ frames), True)
                Case DataSinkType.File
                    fid = New IO.BinaryWriter(New IO.FileStream(My.Computer.FileSystem.CombinePath(path, Date.UtcNow.ToString(RSSBase.fileformat) & ".spc"), IO.FileMode.Create))
            End Select
            Do Until stopflag
                Dim block() As Byte = data(spectra Mod threads)
                ReadSamples(block)
                result = NextSpectrum(block, result, inttime)
                If result IsNot Nothing Then
                    KeepBins(result, kept)
                    If bgs AndAlso bgn < backgroundaveragecount Then
                        For i As Integer = 0 To kept.Length - 1 : background(i) += kept(i) / backgroundaveragecount : Next
                        bgn += 1
                    ElseIf bgs Then
                        For i As Integer = 0 To kept.Length - 1 : kept(i) -= background(i) : Next
                    End If
                    Select Case sinktype
                        Case DataSinkType.RSS
                            server.spectrum(Offset, RSSScale) = kept
                        Case DataSinkType.SPS
                            writer.spectrum(Offset, RSSScale) = kept
                        Case DataSinkType.File
                            For Each v As Double In kept : fid.Write(v) : Next
                    End Select
                End If
                spectra += 1
                If circbufTriggerFlag AndAlso writer IsNot Nothing Then
                    ExportCircular(writer, frames, path)
                    files += 1
                    circbufTriggerFlag = False
                End If
                ShowStatus(sprintf("Integrating ... %d spectra, %d files written.", spectra, files))
                Application.DoEvents()
            Loop
            If writer IsNot Nothing Then ExportCircular(writer, frames, path) : files += 1
        Finally
            If server IsNot Nothing Then server.stopall()
            If fid IsNot Nothing Then fid.Close() : files += 1
            spec.close()
            mir_sdr_Uninit()
        End Try
        ShowStatus(sprintf("Integration stopped: %d spectra, %d files written.", spectra, files))
    End Sub

    ''' <summary>
    ''' Exports a circular writer, oldest to newest; its rows reach back one spectrum of frames
    ''' frames each.
    ''' </summary>
    Private Sub ExportCircular(writer As SPSWriter, frames As Integer, path As String)
        writer.dateend = Now
        writer.dateobs = writer.dateend.AddSeconds(-writer.naxis1 * frames * N / SampleRate)
        writer.export(Nothing, path)
    End Sub

End Class
