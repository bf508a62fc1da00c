' Merges several SPS recordings into one SPSWriter, which the other methods then trim or average
' in place before export writes it out. The constructor takes the first file's width and settings,
' adds each later file's row count and copies spectra from each file until the writer reports
' full. The start date comes from the first file and the other header fields from the last one
' read. All other methods need the writer the constructor builds.
Namespace RSS
Public Class SPSMerge

    Private writer As SPSWriter

    Public Sub New(ParamArray filenames() As String)
        ' UBound of an empty array is -1, so a call with no file names opens the dialog, and
        ' cancelling it throws.
        If UBound(filenames) < 0 Then
            Dim o As New OpenFileDialog With {.CheckFileExists = True, .Filter = "RSS files|*.sps", .Title = "Load configuration", .Multiselect = True}
            If o.ShowDialog() <> DialogResult.OK Then Throw New ArgumentException(sprintf("%s.New - no files chosen.", [GetType].Name))
            filenames = o.FileNames
        End If
        Dim reader As SPSReader = Nothing
        For Each filename As String In filenames
            reader = New SPSReader(filename)
            With reader
                ' Later files only add their rows, so their spectra are taken at the first file's
                ' width.
                If writer Is Nothing Then
                    writer = New SPSWriter(.naxis1, .naxis2, False, .c, .receivercount)
                    writer.dateobs = reader.dateobs
                Else
                    writer.naxis1(0) += .naxis1
                End If
                Try
                    ' The row count grew by this file's rows just before, so the loop copies
                    ' exactly that many spectra.
                    Do Until writer.isfull
                        writer.spectrum = reader.spectrum
                    Loop
                Finally
                    reader.close()
                End Try
            End With
        Next
        With writer
            ' The start date is still the first file's; these fields come from the last file.
            .dateend = reader.dateend
            .author = reader.author
            .observer = reader.observer
            .circular = False
            .freqcent = reader.freqcent
            .freqspan = reader.freqspan
            .observatory = reader.observatory
            .latitude = reader.latitude
            .location = reader.location
            .longitude = reader.longitude
            .elevation = reader.elevation
            .receivercount = reader.receivercount
            .timezone = reader.timezone
        End With
    End Sub

    Public Sub subtractbackground(limits() As Integer)
        With writer
            ' The background is the mean of each column over rows limits(2) to limits(1). For
            ' limits(1)=9 and limits(2)=0, n is 10.
            Dim n As Integer = limits(1) - limits(2) + 1
            Dim bg(.naxis2 - 1) As Single
            For x As Integer = 0 To .naxis2 - 1
                Dim sum As Single = 0
                For y As Integer = limits(2) To limits(1)
                    sum += .data(y)(x)
                Next
                ' bg holds sums here; the division by n happens once, through invn.
                bg(x) = sum
            Next
            Dim invn As Single = 1 / n
            Dim bg2(.naxis2 - 1) As Short
            For x As Integer = 0 To .naxis2 - 1
                bg2(x) = bg(x) * invn
            Next
            For y As Integer = 0 To .naxis1(0) - 1
                Dim row() As Short = .data(y)
                For x As Integer = 0 To .naxis2 - 1
                    ' The subtraction is done in Integer and clamped to the Short range, so -32000
                    ' minus 1000 gives -32768 rather than overflowing.
                    row(x) = Math.Max(-&H8000I, Math.Min(CInt(row(x)) - bg2(x), &H7FFF))
                Next
            Next
        End With
    End Sub

    Public Sub frequencysegment(Optional decimation As Integer = 1, Optional clip As Integer = 1000000000)
        With writer
            Dim width As Integer = .naxis2
            For i As Integer = 0 To .naxis1(0) - 1
                If decimation > 1 Then
                    Dim ret() As Short = .data(i)
                    ' Averages in place: group j is written to j \ decimation, which is at or
                    ' before any column still unread. For width 10 and decimation 3, j is 0, 3 and
                    ' 6, and column 9 is dropped.
                    For j As Integer = 0 To width - decimation Step decimation
                        Dim sum As Integer = 0
                        For k As Integer = j To j + decimation - 1
                            sum += ret(k)
                        Next
                        ret(j \ decimation) = sum / decimation
                    Next
                End If
                ' width was read before the loop, so rows after the first still use the original
                ' width even though naxis2 changes here.
                Dim tmp As Integer = Math.Min(clip, width \ decimation)
                If tmp < width Then
                    .naxis2 = tmp
                    ReDim Preserve .data(i)(tmp - 1)
                End If
            Next
        End With
    End Sub

    Public Sub timesegment(startindex As Integer, Optional endindex As Integer = 1000000000, Optional decimation As Integer = 1)
        With writer
            Dim span As TimeSpan = .dateend.Subtract(.dateobs)
            ' dateend is computed first because both times scale from the original dateobs. For
            ' 100 rows over 100 s, indices 10 and 50 give 10 s and 50 s.
            .dateend = .dateobs.Add(New TimeSpan(CLng(span.Ticks * Math.Min(endindex, .naxis1(0)) / .naxis1(0))))
            .dateobs = .dateobs.Add(New TimeSpan(CLng(span.Ticks * startindex / .naxis1(0))))
            Dim n As Integer = 0
            ' The bound naxis1 - decimation keeps i + decimation - 1 inside the rows; each
            ' averaged row moves down to index n.
            For i As Integer = startindex To Math.Min(endindex, .naxis1(0) - decimation) Step decimation
                Dim ret() As Short = .data(i)
                If decimation > 1 Then
                    For j As Integer = 0 To .naxis2 - 1
                        Dim sum As Integer = 0
                        For k As Integer = i To i + decimation - 1
                            sum += .data(k)(j)
                        Next
                        ret(j) = sum / decimation
                    Next
                End If
                .data(n) = ret
                n += 1
            Next
            If n < .naxis1(0) Then
                .naxis1(0) = n
                ReDim Preserve .data(.naxis1(0) - 1)
            End If
        End With
    End Sub

    Public Sub export(Optional filename As String = Nothing, Optional path As String = Nothing)
        writer.export(filename, path)
    End Sub

End Class
End Namespace
