' Stand-in for WMI's System.Management, whose searcher Mono does not implement. The one query
' asked, "Select * from Win32_Processor", is answered with one processor that holds this
' machine's cores.
Namespace System.Management
    Public Class ManagementObjectSearcher
        Public Sub New(queryString As String)
        End Sub

        Public Function [Get]() As ManagementBaseObject()
            Dim processor As New ManagementBaseObject()
            processor.properties("NumberOfCores") = Environment.ProcessorCount
            Return {processor}
        End Function
    End Class

    Public Class ManagementBaseObject
        Friend properties As New Collections.Generic.Dictionary(Of String, Object)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
