' Streams spectra to one TCP client on the loopback interface, one frame per call. The constructor
' starts listening and a one-second timer. When a connection is pending, the tick handler stops
' the timer and blocks until the accept callback has stored the socket and sent an ASCII intro of
' centre, span, offset and channel count. After that, DataHandler or the spectrum setter sends
' frames of ExportedChannelCount × ReceiverCount Int16 values, reversed in order and closed by two
' 0xFE bytes. WaitForConnection lets a caller wait for the accept, and stopall ends the session.
Imports System.Net.Sockets, System.Net, System.Text

Namespace RSS
Public Class RSSServer
    Inherits TcpListener
    Dim stream As NetworkStream
    ''' <summary>
    ''' Shared by every instance; the tick handler waits on it until AcceptSocketHandler sets it.
    ''' </summary>
    Public Shared clientConnected As New System.Threading.ManualResetEvent(False)
    WithEvents t As New Timer
    Dim clientSocket As Socket
    Public Sub New(port As Integer, fCount As Integer, dfin As Double, fCent As Double, Optional fOffset As Double = 0, Optional rt As ReceiverType = ReceiverType.RTLDongle, Optional cx As ColorRes = ColorRes.tenbit)
        MyBase.New(New IPEndPoint(IPAddress.Loopback, port))
        ' df and ExportedChannelCount must be set before freqcent, because its setter derives the
        ' channel range from both.
        df = dfin
        ExportedChannelCount = fCount
        freqcent = fCent
        FreqOffset = fOffset
        rectype = rt
        c = cx
        ' Sets the clamp range used by the spectrum setter: 0..1023, 0..4095 or -32768..32767.
        ' Other ColorRes values leave both at zero.
        Select Case c
            Case ColorRes.tenbit
                bitmin = 0
                bitmax = 2 ^ 10 - 1
            Case ColorRes.twelvebit
                bitmin = 0
                bitmax = 2 ^ 12 - 1
            Case ColorRes.bipolar
                bitmin = -2 ^ 15
                bitmax = 2 ^ 15 - 1
        End Select
        ' Listening begins here, and the timer then polls for a waiting client once per second.
        Start() : t.Interval = 1000 : t.Start()
    End Sub
    ''' <summary>
    ''' Stopping the timer first makes listening False and prevents a second accept. WaitOne blocks
    ''' this handler until the callback has stored clientSocket. The timer is not restarted, so only
    ''' one client is taken.
    ''' </summary>
    Public Sub listenertimerhandler(x As Object, y As EventArgs) Handles t.Tick
        If Pending() Then
            t.Stop()
            clientConnected.Reset()
            BeginAcceptSocket(AddressOf AcceptSocketHandler, Me)
            clientConnected.WaitOne()
        End If
    End Sub
    ''' <summary>
    ''' True while waiting for a client; False once one has been accepted or stopall has run.
    ''' </summary>
    ReadOnly Property listening() As Boolean
        Get
            Return t.Enabled
        End Get
    End Property
    Sub AcceptSocketHandler(u As IAsyncResult)
        ' The state object is this instance, as passed to BeginAcceptSocket.
        Dim listener As TcpListener = u.AsyncState
        clientSocket = listener.EndAcceptSocket(u)
        clientSocket.Blocking = False
        printf("Client connected completed")
        clientConnected.Set()
        clientSocket.Send(IntroByte())
    End Sub
    ''' <summary>
    ''' Example: centre 100000, span 4000, offset 0 and 5 channels give "F 100000|S 4000|O 0|C 5|".
    ''' </summary>
    Function IntroString() As String
        Return sprintf("F %d|S %d|O %d|C %d|", CInt(freqcent), CInt(freqspan), CInt(FreqOffset), ExportedChannelCount)
    End Function
    Function IntroByte() As Byte()
        Return Encoding.ASCII.GetBytes(IntroString)
    End Function
    Dim DataArray() As Byte
    ''' <summary>
    ''' N is channels × receivers, and the frame is 2N bytes plus a 0xFE 0xFE terminator. DataArray
    ''' is reused and reallocated only when N changes.
    ''' </summary>
    Sub DataHandler(data() As Int16, Optional bigendian As Boolean = False)
        Dim N As Integer = ExportedChannelCount * ReceiverCount
        Dim NB As Integer = N * 2 + 2
        If DataArray Is Nothing OrElse DataArray.Length <> NB Then ReDim DataArray(NB - 1)
        If data.Length <> N Then Throw New ApplicationException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType().Name, data.Length, N))
        ' Reverses the caller's array in place, so the last channel is sent first.
        Array.Reverse(data)
        ' Copies in the machine's byte order; bigendian swaps each byte pair afterwards.
        Buffer.BlockCopy(data, 0, DataArray, 0, 2 * data.Length)
        If bigendian Then
            Dim z As Byte
            For j = 0 To DataArray.Length - 2 Step 2
                z = DataArray(j) : DataArray(j) = DataArray(j + 1) : DataArray(j + 1) = z
            Next
        End If
        DataArray(DataArray.Length - 2) = &HFE
        DataArray(DataArray.Length - 1) = &HFE
        clientSocket.Send(DataArray)
    End Sub
    Dim d() As Int16
    Dim db() As Byte
    ''' <summary>
    ''' Each value becomes (value + offset) × scale × bitmax, clamped to the ColorRes range, and is
    ''' sent as one frame laid out like DataHandler's. Example, ten-bit, scale 1, offset 0: 0.25
    ''' gives 255.75, stored as 256, and 2 clamps to 1023.
    ''' </summary>
    WriteOnly Property spectrum(Optional offset As Double = 0, Optional scale As Double = 1, Optional bigendian As Boolean = False) As Double()
        Set(value As Double())
            Dim N As Integer = ExportedChannelCount * ReceiverCount
            Dim NB As Integer = N * 2 + 2
            If d Is Nothing OrElse d.Length <> N Then ReDim d(N - 1) : ReDim db(NB - 1)
            If value.Length <> N Then Throw New ArgumentException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType().Name, value.Length, N))
            Dim y = scale * bitmax
            For i = 0 To N - 1 : d(i) = Math.Max(bitmin, Math.Min(y * (value(i) + offset), bitmax)) : Next
            Array.Reverse(d)
            Buffer.BlockCopy(d, 0, db, 0, db.Length - 2)
            If bigendian Then
                Dim z As Byte
                ' Stops before the last two bytes, which receive the terminator next.
                For j = 0 To db.Length - 3 Step 2
                    z = db(j) : db(j) = db(j + 1) : db(j + 1) = z
                Next
            End If
            Array.Copy(RSSBase.fefe, 0, db, db.Length - 2, 2)
            clientSocket.Send(db)
        End Set
    End Property
    Private d2() As Int16
    ''' <summary>
    ''' Clamps (value + offset) × scale into d2 and sends it through the Int16 overload, which
    ''' checks the length and reverses d2 in place. offset and scale are left unchanged. d2 is sized
    ''' on the first call only.
    ''' </summary>
    Public Sub DataHandler(d() As Single, ByRef offset As Single, ByRef scale As Single, Optional bigendian As Boolean = False)
        If d2 Is Nothing Then ReDim d2(d.Length - 1)
        For j = 0 To d.Length - 1
            d2(j) = Math.Min(Math.Max(bitmin, (d(j) + offset) * scale), bitmax)
        Next
        DataHandler(d2, bigendian)
    End Sub
    ''' <summary>
    ''' The pause of one timer interval and DoEvents let a pending Tick run before the client socket
    ''' and the listener are closed.
    ''' </summary>
    Public Sub stopall()
        t.Stop()
        Threading.Thread.Sleep(t.Interval)
        Application.DoEvents()
        If Not clientSocket Is Nothing Then clientSocket.Close()
        Me.Stop()
    End Sub
    Public chan1var As Integer, chan2var As Integer
    Public ExportedChannelCount As Integer
    Dim fovar As Double
    Public df As Double
    ''' <summary>
    ''' Setting it centres an ExportedChannelCount-wide run of channel indices, each df wide;
    ''' reading it returns the midpoint of that run. Example: df 1000, 5 channels and 100000 give
    ''' chan1 98, chan2 102, freq1 98000, freq2 102000 and span 4000.
    ''' </summary>
    Property freqcent As Double
        Get
            Return (freq1 + freq2) / 2
        End Get
        Set(value As Double)
            chan1var = CInt(value / df - 0.5 * (ExportedChannelCount - 1))
            chan2var = chan1var + ExportedChannelCount - 1
        End Set
    End Property
    Public ReadOnly Property chan1() As Integer
        Get
            Return chan1var
        End Get
    End Property
    Public ReadOnly Property chan2() As Integer
        Get
            Return chan2var
        End Get
    End Property
    Public ReadOnly Property freqspan() As Double
        Get
            Return freq2 - freq1
        End Get
    End Property
    Public ReadOnly Property freq1() As Double
        Get
            Return chan1var * df
        End Get
    End Property
    Public ReadOnly Property freq2() As Double
        Get
            Return chan2var * df
        End Get
    End Property
    Property FreqOffset As Double
        Get
            Return fovar
        End Get
        Set(value As Double)
            fovar = value
        End Set
    End Property
    ''' <summary>
    ''' This gives 2 for DPS, the FSX10bit and FSX12bit types and DualReceiver, and 1 for the others.
    ''' It sets the samples expected per frame.
    ''' </summary>
    ReadOnly Property ReceiverCount() As Integer
        Get
            ' Values not listed return 0, which makes the expected frame empty.
            Select Case rectype
                Case ReceiverType.DPS, ReceiverType.FSX10bit, ReceiverType.FSX12bit,
                     ReceiverType.FSX12bitSwitching
                    Return 2
                Case ReceiverType.FSX200, ReceiverType.ICOMTuneMode, ReceiverType.RadioComPort,
                     ReceiverType.RTLDongle
                    Return 1
                Case ReceiverType.RTLWideSpectrum, ReceiverType.SDR14, ReceiverType.SingleReceiver
                    Return 1
                Case ReceiverType.DualReceiver
                    Return 2
            End Select
        End Get
    End Property
    Dim rectype As ReceiverType, c As ColorRes, bitmin, bitmax As Single
    ''' <summary>
    ''' quit is ByRef so that handlers run by DoEvents can end the wait. The first loop waits for
    ''' listening to turn True, and the second returns once it turns False, meaning a client was
    ''' accepted.
    ''' </summary>
    Sub WaitForConnection(ByRef quit As Boolean, Optional intervalms As Integer = 300)
        While Not listening AndAlso Not quit : Threading.Thread.Sleep(intervalms) : Application.DoEvents() : End While
        While listening AndAlso Not quit : Threading.Thread.Sleep(intervalms) : Application.DoEvents() : End While
    End Sub
End Class
End Namespace
