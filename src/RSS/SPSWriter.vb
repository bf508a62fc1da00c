' Builds a spectrogram in memory and writes it as a file that SPSReader can parse. data holds
' naxis1 rows of receivercount × naxis2 Int16 values. The spectrum setters fill rows in order: a
' plain writer stops at the last row, and a circular one wraps to overwrite the oldest. export
' opens the file, writes the fixed-width header and its tagged text part, then the rows, and
' closes the file even when writing fails. The shared obs supplies station fields to the
' constructor and to WriteHeader.
Namespace RSS
''' <summary>
''' Writes spectrogram files in the RSS format.
''' </summary>
''' <remarks>
''' All errors are thrown as exceptions.
''' </remarks>
Public Class SPSWriter
    Inherits RSSBase

    Public dateobs, dateend As Date
    Public observatory As String = ""
    Public location As String = ""
    Public latitude As Double = 0R
    Public longitude As Double = 0R
    Public elevation As Double = 0R
    Public timezone As Int16 = 0
    Public observer As String = Nothing
    Public author As String = ""
    Public receivercount As Integer = 1
    Public naxis2 As Int16 'number of frequency channels (frames/subintegrations in astronomy parlance) for the orbiter
    Public freqcent As Double, freqspan As Double '- center frequency and frequency span
    Dim c As ColorRes = ColorRes.tenbit
    Dim bitmax As Int16, bitmin As Int16 '- defined by ColorRes enum
    Dim ext As String 'set automatically to .sps if ColorRes is not bipolar, otherwise .dat
    Public data()() As Int16
    Public circular As Boolean = False
    Friend fid As IO.FileStream, binWriter As IO.BinaryWriter
    Public Shared obs As ObservatoryData

    Private currentspectrum As Integer = 0
    Private naxis1var As Integer

    ''' <summary>
    ''' receivercount must be set before naxis1, because the row length is receivercount × naxis2.
    ''' Example: 100 spectra of 5 channels with 2 receivers give 100 rows of 10 values.
    ''' </summary>
    Public Sub New(numberofspectra As Integer, numberofspectralchannels As Integer, circularmode As Boolean, Optional wordsize As ColorRes = ColorRes.tenbit, Optional reccount As Integer = 1)
        receivercount = reccount
        c = wordsize
        circular = circularmode
        ' naxis2 starts at 0, so a positive channel count takes the branch that allocates every
        ' row afresh.
        Me.naxis1(numberofspectralchannels) = numberofspectra
        With Me
            Select Case c
                Case ColorRes.tenbit
                    bitmax = 2 ^ 10 - 1
                    bitmin = 0
                    ext = ".sps"
                Case ColorRes.twelvebit
                    bitmax = 2 ^ 12 - 1
                    bitmin = 0
                    ext = ".sps"
                Case ColorRes.bipolar
                    bitmax = 2 ^ 15 - 1
                    bitmin = -2 ^ 15
                    ext = ".dat"
            End Select
        End With
        If Not obs Is Nothing Then
            With obs
                Me.observer = .data.observer
                observatory = .data.observatory
                Me.location = .data.location
                Me.latitude = .data.latitude
                Me.longitude = .data.longitude
                Me.timezone = .data.timezone
            End With
        End If
    End Sub
    ''' <summary>
    ''' With no name given, standardfilename is used; FileMode.Create replaces any existing file of
    ''' that name.
    ''' </summary>
    Public Sub OpenFile(Optional filename As String = Nothing, Optional path As String = Nothing)
        If String.IsNullOrEmpty(filename) Then filename = standardfilename()
        Dim usfn As String
        If String.IsNullOrEmpty(path) Then
            usfn = filename
        Else
            usfn = My.Computer.FileSystem.CombinePath(path, filename)
        End If
        fid = New IO.FileStream(usfn, IO.FileMode.Create)
        ' The header's text fields have fixed widths, so each character is written as one ASCII byte.
        binWriter = New IO.BinaryWriter(fid, System.Text.Encoding.ASCII)
    End Sub
    ''' <summary>
    ''' The current UTC time in fileformat, followed by ".sps" or ".dat".
    ''' </summary>
    Public Function standardfilename()
        Return Date.UtcNow.ToString(fileformat) & ext
    End Function
    Public Function standardfilename(t As Date, Optional path As String = Nothing)
        ' t is converted to UTC first, so equal instants given in local or UTC time produce the
        ' same name.
        Dim u As String = t.ToUniversalTime().ToString(fileformat) & ext
        If Not String.IsNullOrEmpty(path) Then u = My.Computer.FileSystem.CombinePath(path, u)
        Return u
    End Function
    Public Sub WriteHeader()
        ' A non-circular writer that is not full shrinks naxis1 to the rows written, so SWEEPS and
        ' the data agree.
        If Not circular AndAlso currentspectrum < naxis1 Then naxis1(0) = currentspectrum
        ' When obs is set, its station fields replace any set directly on this instance.
        If obs IsNot Nothing Then
            With obs
                observatory = .data.observatory
                observer = .data.observer
                author = .data.observer
                timezone = .data.timezone
                latitude = .data.latitude
                longitude = .data.longitude
                location = .data.location
            End With
        End If
        With binWriter
            ' The ten characters "0000202020" come from the version constants. SPSReader reads
            ' exactly ten characters here.
            .Write(sprintf("%05d%02d%03d", majorversion, minorversion, minorminorversion).ToCharArray)
            binWriter.Write(RSSDate(dateobs))
            binWriter.Write(RSSDate(dateend))
            binWriter.Write(latitude)
            binWriter.Write(longitude)
            ' The reader takes the first of these two zeros as elevation and skips the second; the
            ' elevation field is not written.
            binWriter.Write(0R)
            binWriter.Write(0R)
            binWriter.Write(timezone)
            binWriter.Write("0000000000".ToCharArray) 'reserved for future use
            ' Author and observatory take 20 characters and location 40, padded or cut to fit, so
            ' every later field stays in place.
            binWriter.Write(author.PadRight(20).ToCharArray, 0, 20)
            binWriter.Write(observatory.PadRight(20).ToCharArray, 0, 20)
            binWriter.Write(location.PadRight(40).ToCharArray, 0, 40)
            ' SPSReader reads this Int16 into naxis1 and later overwrites it from the SWEEPS tag.
            binWriter.Write(naxis2)
        End With
        ' The tag order must match the positions SPSReader reads. Example: 100 sweeps, centre
        ' 100000, span 4000 and 5 steps give "*[[*SWEEPS100", "LOWF98000", "HIF102000" and
        ' "STEPS5".
        Dim hst(7) As String
        hst(0) = sprintf("*[[*SWEEPS%d", naxis1())
        hst(1) = sprintf("LOWF%d", CInt(freqcent - freqspan / 2))
        hst(2) = sprintf("HIF%d", CInt(freqcent + freqspan / 2))
        hst(3) = sprintf("STEPS%d", naxis2)
        hst(4) = sprintf("DUALSPECFILEFalse")
        hst(5) = sprintf("RCVR%d", receivercount)
        ' COLORRES holds the enum's numeric value.
        hst(6) = sprintf("COLORRES%d", c)
        hst(7) = sprintf("*]]*")
        Dim headerlength = 0
        For j = 0 To hst.Length - 1 : headerlength += hst(j).Length : Next
        ' The length prefix counts every tag plus the one 0xFF byte written after each tag.
        binWriter.Write(headerlength + hst.Length)
        For j = 0 To hst.Length - 1
            binWriter.Write(hst(j).ToCharArray)
            binWriter.Write(ff)
        Next
    End Sub
    ''' <summary>
    ''' datArray keeps the row size of the first call. Rows are written from currentspectrum,
    ''' wrapping modulo naxis1, so a circular buffer goes out oldest first: naxis1 4 with
    ''' currentspectrum 2 writes rows 2, 3, 0, 1. In non-circular mode, currentspectrum equals
    ''' naxis1 after the shrink, so output starts at row 0.
    ''' </summary>
    Public Sub WriteData()
        Static datArray(2 * receivercount * naxis2 - 1) As Byte
        If Not circular AndAlso currentspectrum < data.Length Then naxis1(0) = currentspectrum
        Dim byteswritten As Integer = 2 * receivercount * naxis2
        For s = currentspectrum To currentspectrum + naxis1 - 1
            Buffer.BlockCopy(data(s Mod naxis1), 0, datArray, 0, byteswritten)
            ' Reversing the bytes puts the last channel first and swaps each value's two bytes;
            ' SPSReader reverses them back. Each row is then closed by 0xFE 0xFE.
            Array.Reverse(datArray, 0, byteswritten)
            binWriter.Write(datArray, 0, byteswritten)
            binWriter.Write(fefe)
        Next
    End Sub
    ''' <summary>
    ''' Both fields are set to Nothing, so a second call does nothing.
    ''' </summary>
    Public Sub close()
        If Not fid Is Nothing Then fid.Flush() : fid.Close() : fid = Nothing
        If Not binWriter Is Nothing Then binWriter.Close() : binWriter = Nothing
    End Sub
    Public Sub export(Optional filename As String = Nothing, Optional path As String = Nothing)
        OpenFile(filename, path)
        ' Finally closes the file even when writing the header or the data throws.
        Try
            WriteHeader()
            WriteData()
        Finally
            close()
        End Try
    End Sub
    ''' <summary>
    ''' Smallest value over all rows; Int16.MaxValue when data is empty.
    ''' </summary>
    Public Function minimum() As Int16
        minimum = Int16.MaxValue
        For j = 0 To data.Length - 1
            Dim k = RSSBase.minimum(data(j))
            If k < minimum Then minimum = k
        Next
    End Function
    ''' <summary>
    ''' Largest value over all rows; Int16.MinValue when data is empty.
    ''' </summary>
    Public Function maximum() As Int16
        maximum = Int16.MinValue
        For j = 0 To data.Length - 1
            Dim k = RSSBase.maximum(data(j))
            If k > maximum Then maximum = k
        Next
    End Function

    ''' <summary>
    ''' Copies value into the current row; a value longer than the row makes Array.Copy throw.
    ''' Non-circular writers throw after naxis1 rows, and circular ones wrap to row 0.
    ''' </summary>
    Public WriteOnly Property spectrum As Int16()
        Set(ByVal value As Int16())
            If Not circular AndAlso currentspectrum >= naxis1 Then Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", [GetType].Name, currentspectrum + 1, naxis1))
            Array.Copy(value, data(currentspectrum), value.Length)
            currentspectrum += 1
            If circular Then currentspectrum = currentspectrum Mod naxis1
        End Set
    End Property
    ''' <summary>
    ''' b spans the whole ColorRes range and is computed as an Integer, because bitmax - bitmin is
    ''' 65535 for bipolar, which is beyond Int16. Example, ten-bit, scale 1, offset 0: 0.5 gives
    ''' 511.5, stored as 512, and -0.1 clamps to 0. Elements beyond value's length keep their old
    ''' content.
    ''' </summary>
    WriteOnly Property spectrum(offset As Single, scale As Single) As Single()
        Set(ByVal value As Single())
            If Not circular AndAlso currentspectrum >= naxis1 Then Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", [GetType].Name, currentspectrum + 1, naxis1))
            Dim d = data(currentspectrum)
            Dim b = scale * (CInt(bitmax) - bitmin)
            Dim x = bitmin, y = bitmax
            For i = 0 To value.Length - 1
                d(i) = Math.Min(Math.Max(x, b * (value(i) + offset)), y)
            Next
            currentspectrum += 1
            If circular Then currentspectrum = currentspectrum Mod naxis1
        End Set
    End Property
    ''' <summary>
    ''' Uses the same scaling and clamping as the Single overload, for Double input.
    ''' </summary>
    Public WriteOnly Property spectrum(offset As Double, scale As Double) As Double()
        Set(ByVal value As Double())
            If Not circular AndAlso currentspectrum >= naxis1 Then Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", [GetType].Name, currentspectrum + 1, naxis1))
            Dim d = data(currentspectrum)
            Dim b = scale * (CInt(bitmax) - bitmin)
            Dim x = bitmin, y = bitmax
            For i = 0 To value.Length - 1
                d(i) = Math.Min(Math.Max(x, b * (value(i) + offset)), y)
            Next
            currentspectrum += 1
            If circular Then currentspectrum = currentspectrum Mod naxis1
        End Set
    End Property
    ''' <summary>
    ''' Circular writers never report full.
    ''' </summary>
    Public ReadOnly Property isfull() As Boolean
        Get
            Return Not circular AndAlso currentspectrum = naxis1
        End Get
    End Property
    ''' <summary>
    ''' When newnaxis2 is above 0 and differs from naxis2, every row is reallocated, zeroed, at the
    ''' new length. Otherwise the existing rows are kept, any added rows get the current length, and
    ''' shrinking drops rows from the end. In circular mode, a write position past the new end
    ''' restarts at 0.
    ''' </summary>
    Public Property naxis1(Optional newnaxis2 As Integer = 0) As Integer
        Get
            Return naxis1var
        End Get
        Set(ByVal value As Integer)
            If newnaxis2 > 0 AndAlso naxis2 <> newnaxis2 Then
                ReDim data(value - 1)
                naxis2 = newnaxis2
                For j = 0 To value - 1
                    Dim p(receivercount * naxis2 - 1) As Int16
                    data(j) = p
                Next
            Else
                ReDim Preserve data(value - 1)
                ' naxis1 here is still the old count, because naxis1var is updated only below.
                For j = naxis1 To value - 1
                    Dim p(receivercount * naxis2 - 1) As Int16
                    data(j) = p
                Next
            End If
            naxis1var = value
            If circular AndAlso currentspectrum >= naxis1 Then currentspectrum = 0
        End Set
    End Property
    ''' <summary>
    ''' Creates obs or gives it a new path, shows it, and pumps messages until it is hidden, so the
    ''' call returns only once obs.Visible becomes False.
    ''' </summary>
    Public Shared Sub UpdateObservatoryData(path As String)
        If obs Is Nothing Then
            obs = New ObservatoryData(path)
        Else
            If Not String.IsNullOrEmpty(path) Then obs.path = path
        End If
        obs.Visible = True
        While obs.Visible
            Threading.Thread.Sleep(300) : Application.DoEvents()
        End While
    End Sub
End Class
End Namespace
