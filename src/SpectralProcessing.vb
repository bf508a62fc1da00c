' Computes averaged power spectra from blocks of interleaved complex samples, spreading jobs
' round-robin over a fixed set of per-thread slots. The constructor loads and normalizes filter
' taps when k exceeds 1, allocates each slot's buffers, pins its FFT input and output and builds
' one FFTW plan on those addresses. Each run call fills the current slot, queues process on the
' thread pool and moves to the next slot, so a result comes back threadcount calls later. close
' waits a fixed time, then destroys the plans before unpinning.
Imports FFTWSharp
Imports System.Threading
Imports System.Management
Public Class SpectralProcessing
  ''' <summary>
  ''' Per-job state. Exactly one of rawbytes or rawdoubles is set. fftin and fftout are the pinned
  ''' FFT input and output, and power receives N power bins.
  ''' </summary>
  Structure frameinfo
    Public corecount As Integer
    Public rawbytes() As Byte
    Public rawdoubles() As Double
    Public samples() As Int16
    Public history()() As Double
    Public fftin() As Double
    Public fftout() As Double
    Public power() As Double
    Public taps()() As Double
    Public fftwplan As IntPtr
    ''' <summary>
    ''' Seconds after which process stops early and averages only the frames done so far.
    ''' </summary>
    Public timelimit As Double
  End Structure
  ''' <summary>
  ''' N is the FFT length in complex points, so sample and FFT buffers hold 2N interleaved real and
  ''' imaginary values; k is how many blocks are combined per frame.
  ''' </summary>
  Public bytespersample As Int32 = 4, N As Int32 = 256, k As Int32 = 1, threadcount As Int32, corecount As Int32
  ''' <summary>
  ''' currentthread is the slot the next run call fills; it cycles from 0 to threadcount - 1.
  ''' </summary>
  Dim filtertaps()() As Double, currentthread As Integer
  Public filterpath As String = ""
  Dim integrationtime As Double
  Dim samples()() As Int16
  Dim history()()() As Double
  Dim fftin()() As Double
  Dim fftout()() As Double
  Dim taps()()() As Double
  ''' <summary>
  ''' The pins must last until close, because each plan in fftwplan keeps these addresses.
  ''' </summary>
  Dim fftwhin() As Runtime.InteropServices.GCHandle
  Dim fftwhout() As Runtime.InteropServices.GCHandle
  Dim fftwplan() As IntPtr
  Dim info() As SpectralProcessing.frameinfo
  Public Sub New(ByVal Nin As Int32, ByVal threadcountin As Int32, ByVal inttime As Double, Optional ByVal kin As Int32 = 1, Optional ByVal bps As Int32 = 4, Optional ByVal tapspath As String = Nothing)
    N = Nin
    threadcount = threadcountin
    k = kin
    bytespersample = bps
    integrationtime = inttime
    ' Taps are loaded only for k > 1; the file name holds N in six digits and k in two, so N = 256
    ' and k = 4 give LPF00025604.fcf.
    If k > 1 Then
      Dim filename As String = sprintf("LPF%06d%02d.fcf", N, k)
      If tapspath IsNot Nothing Then
        filename = My.Computer.FileSystem.CombinePath(tapspath, filename)
      End If
      filtertaps = LoadFilterTaps(filename, k, N)
    End If
    'maintain storage arrays
    ReDim samples(threadcount - 1), history(threadcount - 1)
    For j As Integer = 0 To threadcount - 1
      ReDim history(j)(k - 1)
    Next
    ReDim fftin(threadcount - 1), fftout(threadcount - 1), taps(threadcount - 1)
    For j As Integer = 0 To threadcount - 1
      ReDim taps(j)(k - 1)
    Next
    ReDim fftwhin(threadcount - 1), fftwhout(threadcount - 1), fftwplan(threadcount - 1), info(threadcount - 1)
    Dim i As Integer, n2 As Integer = 2 * N
    For i = 0 To threadcount - 1
      ReDim samples(i)(n2 - 1)
      For j As Integer = 0 To k - 1
        ReDim history(i)(j)(n2 - 1)
      Next
      ReDim fftin(i)(n2 - 1)
      ReDim fftout(i)(n2 - 1)
      If k > 1 Then
        For j As Integer = 0 To k - 1
          ReDim taps(i)(j)(0 To N - 1)
          ' Each slot gets its own copy of every tap row.
          Array.Copy(filtertaps(j), taps(i)(j), N)
        Next
      End If
      ' The plan built below keeps these pointers, and fftw.execute reuses them on every frame.
      fftwhin(i) = Runtime.InteropServices.GCHandle.Alloc(fftin(i), Runtime.InteropServices.GCHandleType.Pinned)
      fftwhout(i) = Runtime.InteropServices.GCHandle.Alloc(fftout(i), Runtime.InteropServices.GCHandleType.Pinned)
      ' Measure planning may overwrite fftin and fftout. Both are refilled on every frame.
      fftwplan(i) = fftw.dft_1d(N, fftwhin(i).AddrOfPinnedObject, fftwhout(i).AddrOfPinnedObject, fftw_direction.Forward, fftw_flags.Measure)
    Next
    ' The window is used only when k = 1 and WindowFlag is set.
    win = New WindowFunctions(N, WindowFunctions.wfType.Blackman)
    corecount = 0
    ' Sums NumberOfCores over all Win32_Processor instances, so every socket counts; the total
    ' feeds the time limit set in run.
    For Each item As ManagementBaseObject In New ManagementObjectSearcher("Select * from Win32_Processor").Get()
      corecount += Val(item("NumberOfCores").ToString)
    Next item
  End Sub
  Public Function LoadFilterTaps(ByVal filename As String, ByVal k As Int32, ByVal N As Int32) As Double()()
    Dim f() As String
    Dim tapstring As String = My.Computer.FileSystem.ReadAllText(filename, Text.Encoding.ASCII)
    f = tapstring.Split(ControlChars.Lf)
    If f.Length - 17 < k * N Then
      Throw New ArgumentException(sprintf("%s.process - incorrect number %d of taps found in the filter file %s; %d expected.", Me.GetType().Name, f.Length - 17, filename, k * N))
    End If
    'retrieve taps from the filter file...
    Dim taps()() As Double
    ReDim taps(0 To k - 1)
    Dim peak As Double = -1, tmp() As Double, i As Integer, j As Integer
    For i = 0 To k - 1
      ReDim taps(i)(0 To N - 1)
      tmp = taps(i)
      For j = 0 To N - 1
        tmp(j) = CType(f(N * i + j + 17), Double)
        If Math.Abs(tmp(j)) > peak Then
          peak = Math.Abs(tmp(j))
        End If
      Next j
    Next i
    ' Rescales so the largest tap magnitude becomes 1.5: with peak 0.02, each tap is divided by
    ' 0.02 / 1.5, so -0.01 becomes -0.75.
    For i = 0 To k - 1
      tmp = taps(i)
      For j = 0 To N - 1
        tmp(j) = tmp(j) / (peak / 1.5)
      Next
    Next i
    Return taps
  End Function
  ''' <summary>
  ''' process reads the clock only when f1 is a multiple of pollinterval, frame 0 included.
  ''' </summary>
  Public pollinterval As Integer = 30
  Public WindowFlag As Boolean = False
  Dim win As WindowFunctions
  ''' <summary>
  ''' Runs on a pool thread with a boxed frameinfo read by late binding; its arrays are the slot's
  ''' own buffers, so the slot must not be refilled before this job ends.
  ''' </summary>
  Private Sub process(ByVal info As Object)
    Dim end_k As Int32, sc As Int32, framecount As Int32
    Dim i1 As Int32, blockbytes As Int32, f1 As Int32, m1 As Int32, bufidx As Int32, pos As Int32
    Dim tap As Double, re As Double, im As Double
    Dim samples() As Int16
    Dim fftin(), fftout(), power(), src(), taprow(), tmp() As Double
    Dim t1 As DateTime = Now
    Dim j1 As Integer = N - 1
    Dim n2 As Integer = N << 1
    Dim j2 As Integer = n2 - 1
    Dim scaling As Double
    Dim x1 As Int32, bn1 As Int32, bn1a As Int32
    ' bn1a is the byte length of one block; at 4 bytes per sample and N = 256 that is 1024 bytes,
    ' filling all 2N Int16 entries.
    x1 = 0 : bn1a = bytespersample * N
    samples = info.samples
    fftin = info.fftin : fftout = info.fftout
    power = info.power
    Array.Clear(power, 0, power.Length)
    If info.rawbytes IsNot Nothing Then
      Dim rawbytes() As Byte = info.rawbytes
      framecount = rawbytes.Length \ (bytespersample * N)
      ' Preloads blocks 0 to k - 2 into history slots 0 to k - 2, leaving x1 = k - 1 for the next
      ' block; with k = 1 nothing is preloaded.
      For i1 = 0 To k - 2
        Buffer.BlockCopy(rawbytes, x1 * bn1a, info.samples, 0, bn1a)
        tmp = info.history(x1)
        For m1 = 0 To n2 - 1
          tmp(m1) = samples(m1)
        Next
        x1 += 1
      Next i1
    Else
      Dim rawdoubles() As Double = info.rawdoubles
      framecount = rawdoubles.Length \ n2
      For i1 = 0 To k - 2
        Array.Copy(rawdoubles, x1 * n2, info.history(x1), 0, n2)
        x1 += 1
      Next i1
    End If

    end_k = 0 : bn1 = x1 * bn1a
    ' One block of 2N doubles at 8 bytes each, e.g. 4096 bytes for N = 256; each pass takes block
    ' f1 + k - 1.
    blockbytes = N << 4
    'If it takes more than dwell-time + max tuning time, spit out the results so far...
    For f1 = 0 To framecount - k
      'circular FIR filter on N, k samples to calculate n2 values and store in history
      If k > 1 Then
        ' x1 is the ring slot for the newest block, which overwrites the oldest of the k stored
        ' blocks.
        tmp = info.history(x1)
      Else
        ' Without filtering, the block goes straight into fftin because the plan is bound to that
        ' pinned array.
        tmp = fftin
      End If
      If info.rawbytes IsNot Nothing Then
        ' bn1 starts past the k - 1 preloaded blocks and advances one block per frame.
        Buffer.BlockCopy(info.rawbytes, bn1, samples, 0, bn1a) : bn1 += bn1a
        For i1 = 0 To j2
          tmp(i1) = samples(i1)
        Next
      Else
        Buffer.BlockCopy(info.rawdoubles, (f1 + k - 1) * blockbytes, tmp, 0, blockbytes)
      End If
      If k > 1 Then
        ' Each output value is a weighted sum of the same position across the last k blocks,
        ' folding k * N taps into one N-point FFT input; each tap scales both the real and the
        ' imaginary value.
        Array.Clear(fftin, 0, n2)
        For i1 = 0 To k - 1
          ' This walks from oldest to newest block: with k = 4 and x1 = 1, tap rows 0 to 3 read
          ' slots 2, 3, 0, 1.
          bufidx = (x1 + i1 + 1) Mod k
          src = info.history(bufidx)
          taprow = info.taps(i1)
          pos = 0
          For m1 = 0 To j1
            tap = taprow(m1)
            fftin(pos) += tap * src(pos)
            pos += 1
            fftin(pos) += tap * src(pos)
            pos += 1
          Next m1
        Next
      Else
        If WindowFlag Then
          win.mult2(tmp)
        End If
      End If
      x1 = (x1 + 1) Mod k
      fftw.execute(info.fftwplan)
      For i1 = 0 To j1
        sc = i1 << 1
        re = fftout(sc) : im = fftout(sc + 1)
        ' Accumulates the squared magnitude of each bin across frames, in FFTW output order.
        power(i1) += re * re + im * im
      Next
      If f1 Mod pollinterval = 0 Then
        If Now.Subtract(t1).TotalSeconds > info.timelimit Then
          ' Frame f1 is already summed, so f1 + 1 frames count in the scaling.
          end_k = f1 + 1
          Exit For
        End If
      End If
    Next

    ' Without a timeout, the divisor counts framecount - k + 1 frames. For example, 100 blocks, k
    ' = 4 and N = 256 scale by 1 / (97 * 256).
    If end_k = 0 Then end_k = framecount - k + 1
    scaling = 1.0 / (end_k * N)
    For sc = 0 To j1
      power(sc) *= scaling
    Next
  End Sub
  ''' <summary>
  ''' The job clears result and writes into it. The return value is the result array of the slot the
  ''' next call will reuse, that is, from the call threadcount calls earlier; the first threadcount
  ''' - 1 calls return Nothing.
  ''' </summary>
  Public Function run(ByVal data() As Byte, ByVal result() As Double) As Double()
    info(currentthread).rawbytes = data
    info(currentthread).rawdoubles = Nothing
    info(currentthread).samples = samples(currentthread)
    info(currentthread).history = history(currentthread)
    If k > 1 Then
      info(currentthread).taps = taps(currentthread)
    Else
      info(currentthread).taps = Nothing
    End If
    info(currentthread).fftin = fftin(currentthread)
    info(currentthread).fftout = fftout(currentthread)
    info(currentthread).power = result
    info(currentthread).fftwplan = fftwplan(currentthread)
    ' For integrationtime 0.1, 4 cores and 8 threads this gives 0.1 * (4 - 0.2) = 0.38 seconds.
    info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) - 0.2)
    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf process), info(currentthread))
    currentthread = (currentthread + 1) Mod threadcount
    Return info(currentthread).power
  End Function
  ''' <summary>
  ''' Like the Byte overload, but each block in data is already 2N interleaved doubles.
  ''' </summary>
  Public Function run(ByVal data() As Double, ByVal result() As Double) As Double()
    info(currentthread).rawbytes = Nothing
    info(currentthread).rawdoubles = data
    ' Setting rawbytes to Nothing selects the Double path in process, which never touches samples.
    info(currentthread).samples = Nothing
    info(currentthread).history = history(currentthread)
    If k > 1 Then
      info(currentthread).taps = taps(currentthread)
    Else
      info(currentthread).taps = Nothing
    End If
    info(currentthread).fftin = fftin(currentthread)
    info(currentthread).fftout = fftout(currentthread)
    info(currentthread).power = result
    info(currentthread).fftwplan = fftwplan(currentthread)
    info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) - 0.2)
    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf process), info(currentthread))
    currentthread = (currentthread + 1) Mod threadcount
    Return info(currentthread).power
  End Function
  Public Sub finalize()
    Me.close()
    MyBase.finalize()
  End Sub
  ''' <summary>
  ''' Waits a fixed time rather than tracking jobs, then destroys each plan before freeing the pins
  ''' it points at; no jobs can run afterwards.
  ''' </summary>
  Public Sub close()
    printf("***************")
    waittofinish()
    printf("***************")
    For i As Integer = 0 To threadcount - 1
      fftw.destroy_plan(fftwplan(i))
      fftwhin(i).Free() : fftwhout(i).Free()
    Next
  End Sub
  ''' <summary>
  ''' A result returned by run belongs to the job queued threadcount calls earlier.
  ''' </summary>
  ReadOnly Property Latency() As Integer
    Get
      Return threadcount
    End Get
  End Property
  Public Sub waittofinish()
    ' Sleeps threadcount * (integrationtime + 0.03) seconds, e.g. 520 ms for 4 slots at 0.1 s,
    ' without checking whether jobs have ended.
    Thread.Sleep(threadcount * (integrationtime + 0.03) * 1000)
  End Sub


End Class
