''' <summary>
''' Builds a cosine-sum window of length N from the coefficient set of the chosen type and keeps it
''' as both Double and Single arrays. Each point sums 1.73 * a_j * cos(2πj(i − N\2)/N), so the
''' centre sample i = N\2 gets 1.73 times the coefficient total, and for Hanning i = 0 gives zero.
''' The * operators scale the first N entries of a real array in place and return that array. mult2
''' reads the array as N interleaved real and imaginary pairs and scales both parts by the same
''' window value.
''' </summary>
Public Class WindowFunctions
  Public Enum wfType
    Hanning
    Hamming
    Blackman
    Nuttall
    BlackmanNuttall
    BlackmanHarris
    FlatTop
  End Enum
  Private N As Integer
  Private ws() As Single = Nothing, wd() As Double = Nothing
  Sub New(ByVal Nval As Integer, ByVal t As wfType)
    N = Nval
    Dim dwset() As Double = Nothing
    Select Case t
      Case wfType.Hanning
        dwset = {0.5, 0.5}
      Case wfType.Hamming
        dwset = {0.54, 0.46}

      Case wfType.Blackman
        dwset = {0.4265907136715391, 0.4965606190885641, 0.07684866723989682}
      Case wfType.Nuttall
        dwset = {0.355768, 0.487396, 0.144232, 0.012604}
      Case wfType.BlackmanNuttall
        dwset = {0.3635819, 0.4891775, 0.1365995, 0.0106411}
      Case wfType.BlackmanHarris
        dwset = {0.35875, 0.48829, 0.14128, 0.01168}

      Case wfType.FlatTop
        dwset = {0.21557895, 0.41663158, 0.277263158, 0.083578947, 0.006947368}
    End Select

    ReDim wd(0 To N - 1), ws(0 To N - 1)
    Dim sum As Double, j As Integer, ii As Integer
    For ii = 0 To N - 1
      sum = 0.0#
      For j = 0 To dwset.Length - 1
        sum += 1.73 * dwset(j) * Math.Cos(2 * Math.PI * j * (ii - N \ 2) / N)
      Next j
      wd(ii) = sum
      ws(ii) = sum
    Next
  End Sub
  Public Shared Operator *(ByVal x As WindowFunctions, ByVal y() As Double) As Double()
    Dim i As Integer
    For i = 0 To x.N - 1
      y(i) *= x.wd(i)
    Next
    Return y
  End Operator
  Public Shared Operator *(ByVal x As WindowFunctions, ByVal y() As Single) As Single()
    Dim i As Integer
    For i = 0 To x.N - 1
      y(i) *= x.ws(i)
    Next
    Return y
  End Operator
  Public Sub mult2(ByVal y() As Double)
    Dim i As Integer, j As Integer
    For i = 0 To N - 1
      j = i << 1
      y(j) *= wd(i)
      y(j Or 1) *= wd(i)
    Next
  End Sub
  Public Sub mult2(ByVal y() As Single)
    Dim i As Integer, j As Integer
    For i = 0 To N - 1
      j = i << 1
      y(j) *= ws(i)
      y(j Or 1) *= ws(i)
    Next
  End Sub

End Class
