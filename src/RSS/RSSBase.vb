' Shared helpers and constants for the RSS spectrogram classes: version numbers, the file-name
' date format, the separator bytes placed in files and streams, a day count from 1900-01-01, Int16
' array extremes and decibel conversion.
Namespace RSS
Public Class RSSBase
    Public Const majorversion As Integer = 2, minorversion As Integer = 2, minorminorversion As Integer = 20
    Public Shared fileformat As String = "yyyyMMddTHHmmss"
    Friend Shared ff As Byte = &HFF, fefe() As Byte = {&HFE, &HFE}
    ''' <summary>
    ''' Nothing (Date.MinValue) counts from now. Example: one day after the epoch gives 1.0.
    ''' </summary>
    Public Shared Function RSSDate(Optional ByVal x As Date = Nothing) As Double
        If x = Nothing Then Return (Now - New Date(1900, 1, 1)).TotalDays
        Return (x - New Date(1900, 1, 1)).TotalDays
    End Function
    ''' <summary>
    ''' An empty array returns Int16.MaxValue, and maximum likewise returns Int16.MinValue.
    ''' </summary>
    Public Shared Function minimum(data() As Int16) As Int16
        minimum = Int16.MaxValue
        For j = 0 To data.Length - 1
            If data(j) < minimum Then minimum = data(j)
        Next
    End Function
    Public Shared Function maximum(data() As Int16) As Int16
        maximum = Int16.MinValue
        For j = 0 To data.Length - 1
            If data(j) > maximum Then maximum = data(j)
        Next
    End Function
    ''' <summary>
    ''' power selects 10·log10, otherwise 20·log10 for amplitudes; x = 100 gives 20 or 40.
    ''' </summary>
    Public Shared Function dB(x As Single, Optional power As Boolean = True) As Single
        If power Then
            Return 10 * Math.Log10(x)
        Else
            Return 20 * Math.Log10(x)
        End If
    End Function
End Class
End Namespace
