' Stand-in for the Radio Sky Spectrograph viewer: connects to the program's RSS feed, reads the
' introduction "F centre|S span|O offset|C channels|" and then frames of that many 16-bit values,
' last channel first, each ended by 0xFE 0xFE, and prints each frame's peak channel and value
' until the program closes the feed. Arguments: host (default localhost) and port (default 8888).
Imports System.Net.Sockets

Module Program
    Sub Main(args() As String)
        Dim host As String = If(args.Length > 0, args(0), "localhost")
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 8888)
        Using client As New TcpClient(host, port), reader As New IO.BinaryReader(client.GetStream())
            Dim intro As String = ""
            While intro.Split("|"c).Length < 5
                intro &= ChrW(reader.ReadByte())
            End While
            Console.WriteLine(intro)
            Dim channels As Integer = CInt(intro.Split("|"c)(3).Substring(2))
            Dim frame As Integer = 0
            Try
                Do
                    Dim values(channels - 1) As Short
                    For j As Integer = channels - 1 To 0 Step -1
                        values(j) = reader.ReadInt16()
                    Next
                    reader.ReadBytes(2)
                    Dim peak As Integer = Array.IndexOf(values, values.Max())
                    Console.WriteLine("frame {0}: peak channel {1} value {2}", frame, peak, values(peak))
                    frame += 1
                Loop
            Catch ex As IO.EndOfStreamException
                Console.WriteLine("feed closed after {0} frames", frame)
            End Try
        End Using
    End Sub
End Module
