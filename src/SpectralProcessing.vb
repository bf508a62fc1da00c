Imports FFTWSharp
Imports System.Threading
Imports System.Management
Public Class SpectralProcessing
  ''' <summary>
  ''' Per-job state. Exactly one of buf1a (raw bytes) or buf1b (doubles) is set. buf4 and buf5 are
  ''' the pinned FFT input and output, and buf6 receives N power bins.
  ''' </summary>
  Structure frameinfo
    Public corecount As Integer
    Public buf1a() As Byte
    Public buf1b() As Double
    Public buf2() As Int16
    Public buf3()() As Double
    Public buf4() As Double
    Public buf5() As Double
    Public buf6() As Double
    Public taps()() As Double
    Public fftwplan As IntPtr
    Public timelimit As Double
  End Structure
  Public bytespersample As Int32 = 4, N As Int32 = 256, k As Int32 = 1, threadcount As Int32, corecount As Int32
  Dim filtertaps()() As Double, currentthread As Integer
  Public filterpath As String = ""
  Dim integrationtime As Double
  Dim buf2()() As Int16
  Dim buf3()()() As Double
  Dim buf4()() As Double
  Dim buf5()() As Double
  Dim taps()()() As Double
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
    If k > 1 Then
      ' For example, N = 256 and k = 4 give "LPF00025604.fcf".
      Dim filename As String = sprintf("LPF%06d%02d.fcf", N, k)
      If tapspath IsNot Nothing Then
        filename = My.Computer.FileSystem.CombinePath(tapspath, filename)
      End If
      filtertaps = LoadFilterTaps(filename, k, N)
    End If
    'maintain storage arrays
    ReDim buf2(threadcount - 1), buf3(threadcount - 1)
    For j As Integer = 0 To threadcount - 1
      ReDim buf3(j)(k - 1)
    Next
    ReDim buf4(threadcount - 1), buf5(threadcount - 1), taps(threadcount - 1)
    For j As Integer = 0 To threadcount - 1
      ReDim taps(j)(k - 1)
    Next
    ' Each slot gets its own pinned buffers and plan, so jobs in different slots never share FFT
    ' memory.
    ReDim fftwhin(threadcount - 1), fftwhout(threadcount - 1), fftwplan(threadcount - 1), info(threadcount - 1)
    Dim i As Integer, n2 As Integer = 2 * N
    For i = 0 To threadcount - 1
      ReDim buf2(i)(n2 - 1)
      For j As Integer = 0 To k - 1
        ReDim buf3(i)(j)(n2 - 1)
      Next
      ReDim buf4(i)(n2 - 1)
      ReDim buf5(i)(n2 - 1)
      If k > 1 Then
        For j As Integer = 0 To k - 1
          ReDim taps(i)(j)(0 To N - 1)
          Array.Copy(filtertaps(j), taps(i)(j), N)
        Next
      End If
      fftwhin(i) = Runtime.InteropServices.GCHandle.Alloc(buf4(i), Runtime.InteropServices.GCHandleType.Pinned)
      fftwhout(i) = Runtime.InteropServices.GCHandle.Alloc(buf5(i), Runtime.InteropServices.GCHandleType.Pinned)
      ' Measure planning may overwrite buf4 and buf5. Both are refilled on every frame.
      fftwplan(i) = fftw.dft_1d(N, fftwhin(i).AddrOfPinnedObject, fftwhout(i).AddrOfPinnedObject, fftw_direction.Forward, fftw_flags.Measure)
    Next
    win = New WindowFunctions(N, WindowFunctions.wfType.Blackman)
    corecount = 0
    ' Adds up the cores of every processor package.
    For Each item As ManagementBaseObject In New ManagementObjectSearcher("Select * from Win32_Processor").Get()
      corecount += Val(item("NumberOfCores").ToString)
    Next item
  End Sub
  Public Function LoadFilterTaps(ByVal filename As String, ByVal k As Int32, ByVal N As Int32) As Double()()
    Dim f() As String
    Dim tapstring As String = My.Computer.FileSystem.ReadAllText(filename, Text.Encoding.ASCII)
    f = tapstring.Split(CType(vbLf, Char))
    If f.Length - 17 < k * N Then
      Throw New ArgumentException(sprintf("%s.process - incorrect number %d of taps found in the filter file %s; %d expected.", Me.GetType().Name, f.Length - 17, filename, k * N))
    End If
    'retrieve taps from the filter file...
    Dim taps()() As Double
    ReDim taps(0 To k - 1)
    Dim dtmp As Double = -1, tmp() As Double, i As Integer, j As Integer
    For i = 0 To k - 1
      ReDim taps(i)(0 To N - 1)
      tmp = taps(i)
      For j = 0 To N - 1
        tmp(j) = CType(f(N * i + j + 17), Double)
        If Math.Abs(tmp(j)) > dtmp Then
          dtmp = Math.Abs(tmp(j))
        End If
      Next j
    Next i
    ' Scales all taps so the largest magnitude becomes 1.5. For example, a peak of 0.3 divides
    ' every tap by 0.2.
    For i = 0 To k - 1
      tmp = taps(i)
      For j = 0 To N - 1
        tmp(j) = tmp(j) / (dtmp / 1.5)
      Next
    Next i
    Return taps
  End Function
  Public pollinterval As Integer = 30
  Public WindowFlag As Boolean = False
  Dim win As WindowFunctions
  Private Sub process(ByVal info As Object)
    Dim end_k As Int32, sc As Int32, frameagain As Int32
    Dim i1 As Int32, k1 As Int32, f1 As Int32, m1 As Int32, bufidx As Int32, pos As Int32
    Dim tap As Double, re As Double, im As Double
    Dim buf2() As Int16
    Dim buf4(), buf5(), buf6(), src(), taprow(), tmp() As Double
    Dim t1 As DateTime = Now
    Dim j1 As Integer = N - 1
    Dim n2 As Integer = N << 1
    Dim j2 As Integer = n2 - 1
    Dim scaling As Double
    Dim rootN As Double = Math.Sqrt(N)
    Dim x1 As Int32, bn1 As Int32, bn1a As Int32
    x1 = 0 : bn1a = bytespersample * N
    buf2 = info.buf2
    buf4 = info.buf4 : buf5 = info.buf5
    buf6 = info.buf6
    Array.Clear(buf6, 0, buf6.Length)
    ' Prime the filter history with the first k - 1 blocks, leaving x1 = k - 1 as the slot for the
    ' next block.
    If info.buf1a IsNot Nothing Then
      Dim buf1a() As Byte = info.buf1a
      ' Only whole blocks count, so a trailing partial block is ignored.
      frameagain = buf1a.Length \ (bytespersample * N)
      For i1 = 0 To k - 2
        Buffer.BlockCopy(buf1a, x1 * bn1a, info.buf2, 0, bn1a)
        tmp = info.buf3(x1)
        For m1 = 0 To n2 - 1
          tmp(m1) = buf2(m1)
        Next
        x1 += 1
      Next i1
    Else
      Dim buf1b() As Double = info.buf1b
      frameagain = buf1b.Length \ n2
      For i1 = 0 To k - 2
        tmp = info.buf3(x1)
        Array.Copy(buf1b, x1 * n2, info.buf3(x1), 0, n2)
        x1 += 1
      Next i1
    End If

    end_k = 0 : bn1 = x1 * bn1a
    ' This is the byte size of one block of 2N doubles, because BlockCopy offsets are in bytes.
    ' For example, N = 256 gives 4096.
    k1 = N << 4
    'If it takes more than dwell-time + max tuning time, spit out the results so far...
    For f1 = 0 To frameagain - k
      'circular FIR filter on N, k samples (buf2) to calculate n2 values and store in buf3
      If k > 1 Then
        tmp = info.buf3(x1)
      Else
        ' Without filtering, the block goes straight into buf4 because the plan is bound to that
        ' pinned array.
        tmp = buf4
      End If
      If info.buf1a IsNot Nothing Then
        Buffer.BlockCopy(info.buf1a, bn1, buf2, 0, bn1a) : bn1 += bn1a
        For i1 = 0 To j2
          tmp(i1) = buf2(i1)
        Next
      Else
        Buffer.BlockCopy(info.buf1b, (f1 + k - 1) * k1, tmp, 0, k1)
      End If
      If k > 1 Then
        Array.Clear(buf4, 0, n2)
        For i1 = 0 To k - 1
          ' Branch i reads block (x1 + i + 1) Mod k, so the last tap row meets the newest block x1
          ' and row 0 meets the oldest. With k = 4 and x1 = 3, rows 0..3 read blocks 0..3.
          bufidx = (x1 + i1 + 1) Mod k
          src = info.buf3(bufidx)
          taprow = info.taps(i1)
          pos = 0
          For m1 = 0 To j1
            tap = taprow(m1)
            buf4(pos) += tap * src(pos)
            pos += 1
            buf4(pos) += tap * src(pos)
            pos += 1
          Next m1
        Next
      Else
        If WindowFlag = True Then
          win.mult2(tmp)
        End If
      End If
      ' The next block overwrites the oldest history slot.
      x1 = (x1 + 1) Mod k
      fftw.execute(info.fftwplan)
      For i1 = 0 To j1
        sc = i1 << 1
        re = buf5(sc) : im = buf5(sc + 1)
        buf6(i1) += re * re + im * im
      Next
      ' Frame 0 is always checked. pollinterval must be positive, or Mod throws.
      If f1 Mod pollinterval = 0 Then
        If Now.Subtract(t1).TotalSeconds > info.timelimit Then
          end_k = f1 + 1
          Exit For
        End If
      End If
    Next

    ' Without a timeout, the divisor counts frameagain - k + 1 frames. For example, 100 blocks, k
    ' = 4 and N = 256 scale by 1 / (97 * 256).
    If end_k = 0 Then end_k = frameagain - k + 1
    scaling = 1.0 / (end_k * N)
    For sc = 0 To j1
      buf6(sc) *= scaling
    Next
  End Sub
  ''' <summary>
  ''' The structure is boxed when queued, so the worker keeps its own copy of the slot fields while
  ''' the arrays inside stay shared. Returns the result array passed threadcount calls earlier, or
  ''' Nothing for the first threadcount - 1 calls.
  ''' </summary>
  Public Function run(ByVal data() As Byte, ByVal result() As Double) As Double()
    info(currentthread).buf1a = data
    info(currentthread).buf1b = Nothing
    info(currentthread).buf2 = buf2(currentthread)
    info(currentthread).buf3 = buf3(currentthread)
    If k > 1 Then
      info(currentthread).taps = taps(currentthread)
    Else
      info(currentthread).taps = Nothing
    End If
    info(currentthread).buf4 = buf4(currentthread)
    info(currentthread).buf5 = buf5(currentthread)
    info(currentthread).buf6 = result
    info(currentthread).fftwplan = fftwplan(currentthread)
    ' For example, 0.1 s integration, 4 cores and 8 threads give a budget of 0.38 s.
    info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) - 0.2)
    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf process), info(currentthread))
    currentthread = (currentthread + 1) Mod threadcount
    Return info(currentthread).buf6
  End Function
  Public Function run(ByVal data() As Double, ByVal result() As Double) As Double()
    info(currentthread).buf1a = Nothing
    info(currentthread).buf1b = data
    ' Setting buf1a to Nothing selects the Double path in process, which never touches buf2.
    info(currentthread).buf2 = Nothing
    info(currentthread).buf3 = buf3(currentthread)
    If k > 1 Then
      info(currentthread).taps = taps(currentthread)
    Else
      info(currentthread).taps = Nothing
    End If
    info(currentthread).buf4 = buf4(currentthread)
    info(currentthread).buf5 = buf5(currentthread)
    info(currentthread).buf6 = result
    info(currentthread).fftwplan = fftwplan(currentthread)
    info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) - 0.2)
    ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf process), info(currentthread))
    currentthread = (currentthread + 1) Mod threadcount
    Return info(currentthread).buf6
  End Function
  Public Sub finalize()
    Me.close()
    MyBase.finalize()
  End Sub
  ''' <summary>
  ''' Plans are destroyed and buffers unpinned only after the wait, because workers write through
  ''' the pinned addresses.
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
  ''' This is the number of run calls before a submitted result comes back.
  ''' </summary>
  ReadOnly Property Latency() As Object
    Get
      Return threadcount
    End Get
  End Property
  Public Sub waittofinish()
    ' For example, 4 threads at 0.1 s sleep 0.52 s.
    Thread.Sleep(threadcount * (integrationtime + 0.03) * 1000)
  End Sub


End Class
