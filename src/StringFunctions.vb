Imports System.Text.RegularExpressions

''' <summary>
''' C-style text formatting and the one-tag-a-line XML used by the configuration files.
''' </summary>
Public Module StringFunctions
    ''' <summary>
    ''' Formats as C's sprintf for %d, %s and %f with the flags - and 0, a width and a precision.
    ''' %d rounds its argument to a whole number, so Doubles and enums pass. Numbers follow the
    ''' current culture.
    ''' </summary>
    Public Function sprintf(format As String, ParamArray args() As Object) As String
        Dim n As Integer = 0
        Return Regex.Replace(format, "%([-0]*)(\d*)(?:\.(\d+))?([dsf])",
            Function(m As Match)
                Dim flags As String = m.Groups(1).Value, arg As Object = args(n)
                Dim width As Integer = Val(m.Groups(2).Value), s As String
                n += 1
                Select Case m.Groups(4).Value
                    Case "d"
                        s = CLng(arg).ToString()
                    Case "f"
                        s = CDbl(arg).ToString("F" & If(m.Groups(3).Success, m.Groups(3).Value, "6"))
                    Case Else
                        s = CStr(arg)
                End Select
                If flags.Contains("-") Then Return s.PadRight(width)
                If Not flags.Contains("0") Then Return s.PadLeft(width)
                If s.StartsWith("-") Then Return "-" & s.Substring(1).PadLeft(width - 1, "0"c)
                Return s.PadLeft(width, "0"c)
            End Function)
    End Function

    ''' <summary>
    ''' Writes the sprintf text to standard output, with no line end added.
    ''' </summary>
    Public Sub printf(format As String, ParamArray args() As Object)
        Console.Write(sprintf(format, args))
    End Sub

    Public Function XMLEnclose(value As String, tag As String) As String
        Return "<" & tag & ">" & value & "</" & tag & ">"
    End Function

    ''' <summary>
    ''' Returns the text between the first &lt;tag&gt; and the &lt;/tag&gt; after it, and throws
    ''' ArgumentException when either is absent. Every caller passes False as the third argument,
    ''' which changes nothing.
    ''' </summary>
    Public Function XMLTag(text As String, tag As String, flag As Boolean) As String
        Dim i As Integer = text.IndexOf("<" & tag & ">")
        Dim j As Integer = If(i < 0, -1, text.IndexOf("</" & tag & ">", i))
        If j < 0 Then Throw New ArgumentException(sprintf("XMLTag - tag %s not found.", tag))
        i += tag.Length + 2
        Return text.Substring(i, j - i)
    End Function
End Module
