' Stand-in for the FFTWSharp library: the members SpectralProcessing calls, bound straight to
' FFTW itself (Debian's libfftw3-double3), which does the transforms.
Imports System.Runtime.InteropServices

Namespace FFTWSharp
    Public Enum fftw_direction
        Forward = -1
    End Enum

    Public Enum fftw_flags
        Measure = 0
    End Enum

    Public Class fftw
        ''' <summary>
        ''' Plans an n-point complex transform between two pinned arrays of n interleaved
        ''' re, im doubles.
        ''' </summary>
        <DllImport("libfftw3.so.3", EntryPoint:="fftw_plan_dft_1d")>
        Public Shared Function dft_1d(n As Integer, input As IntPtr, output As IntPtr, direction As fftw_direction, flags As fftw_flags) As IntPtr
        End Function

        <DllImport("libfftw3.so.3", EntryPoint:="fftw_execute")>
        Public Shared Sub execute(plan As IntPtr)
        End Sub

        <DllImport("libfftw3.so.3", EntryPoint:="fftw_destroy_plan")>
        Public Shared Sub destroy_plan(plan As IntPtr)
        End Sub
    End Class
End Namespace
