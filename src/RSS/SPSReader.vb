' Reads a spectrogram file written by SPSWriter. The constructor parses the fixed-width binary
' header and the tagged text header after it. The spectrum property then returns the rows one at a
' time in file order, and close releases the stream and reader.
Namespace RSS
Public Class SPSReader
    Inherits RSSBase
    Public dateobs, dateend As Date
    Public observatory As String
    Public location As String
    Public latitude As Double
    Public longitude As Double
    Public elevation As Double
    Public timezone As Int16
    Public observer As String
    Public author As String
    Public receivercount As Integer
    Public naxis1 As Integer
    Public naxis2 As Int16 'number of frequency channels (frames/subintegrations in astronomy parlance) for the orbiter
    Public freqcent As Double, freqspan As Double '- center frequency and frequency span
    Public c As ColorRes = ColorRes.tenbit
    Dim bitmax As Int16, bitmin As Int16 '- defined by ColorRes enum
    Friend fid As IO.FileStream, binReader As IO.BinaryReader
    Private currentspectrum As Integer = 0
    Public Sub New(filename As String)
        fid = New IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        binReader = New IO.BinaryReader(fid)
        ' The version characters, the elevation, the next double and the reserved characters are
        ' read only to move past them.
        Dim ds As String = New String(binReader.ReadChars(10))
        ' Days since 1900-01-01, as RSSDate writes them.
        dateobs = New Date(1900, 1, 1).AddDays(binReader.ReadDouble)
        dateend = New Date(1900, 1, 1).AddDays(binReader.ReadDouble)
        latitude = binReader.ReadDouble
        longitude = binReader.ReadDouble
        Dim elev As Double = binReader.ReadDouble
        binReader.ReadDouble()
        timezone = binReader.ReadInt16
        Dim st As String = New String(binReader.ReadChars(10))
        author = New String(binReader.ReadChars(20)) : author = author.Trim
        observatory = New String(binReader.ReadChars(20)) : observatory = observatory.Trim
        location = New String(binReader.ReadChars(40)) : location = location.Trim
        ' This Int16 is the channel count the writer stores; the SWEEPS tag below replaces it with
        ' the spectrum count.
        naxis1 = binReader.ReadInt16
        Dim headerlength As Integer = binReader.ReadInt32()
        Dim header As String = System.Text.Encoding.ASCII.GetString(binReader.ReadBytes(headerlength))
        ' Drops the leading "*[[*" and the trailing "*]]*" together with its separator byte.
        header = header.Substring(4, header.Length - 9)
        ' Encoding.ASCII decodes the 0xFF separators as '?', so '?' is a split character too. Tags
        ' are taken by position: SWEEPS, LOWF, HIF, STEPS, one skipped, RCVR, COLORRES.
        Dim p() = header.Split({Chr(ff), "?"c})
        naxis1 = CInt(p(0).Substring(6))
        Dim LOF As Double = CDbl(p(1).Substring(4))
        Dim HIF As Double = CDbl(p(2).Substring(3))
        ' Example: LOWF 98000 and HIF 102000 give a centre of 100000 and a span of 4000.
        freqcent = (LOF + HIF) / 2 : freqspan = HIF - LOF
        naxis2 = CInt(p(3).Substring(5))
        ' A bare "RCVR" with no number means one receiver.
        If p(5).Length > 4 Then receivercount = CInt(p(5).Substring(4)) Else receivercount = 1
        c = p(6).Substring(8)
    End Sub
    ''' <summary>
    ''' Each read consumes one row. A non-null data array is filled and returned in place of a new
    ''' one. After naxis1 rows, an ArgumentException is thrown.
    ''' </summary>
    Public ReadOnly Property spectrum(Optional data() As Int16 = Nothing) As Int16()
        Get
            If currentspectrum < naxis1 Then
                Dim s() As Int16
                If data Is Nothing Then ReDim s(receivercount * naxis2 - 1) Else s = data
                For j = 0 To s.Length - 1 : s(j) = binReader.ReadInt16 : Next
                binReader.ReadBytes(fefe.Length) ' the 0xFE 0xFE that ends each row
                Static datArray(2 * receivercount * naxis2 - 1) As Byte
                Dim byteswritten As Integer = 2 * receivercount * naxis2
                Buffer.BlockCopy(s, 0, datArray, 0, byteswritten)
                ' Reversing all the bytes undoes the writer's reversal, so values come back in
                ' channel order and in the machine's byte order. datArray is sized on the first
                ' call.
                Array.Reverse(datArray)
                Buffer.BlockCopy(datArray, 0, s, 0, byteswritten)
                currentspectrum += 1 : Return s
            Else
                Throw New ArgumentException(sprintf("%s.spectrum - ran out of spectra.", [GetType].Name))
            End If
        End Get
    End Property
    Public Sub close()
        fid.Flush() : fid.Close()
        binReader.Close()
    End Sub
End Class
End Namespace
