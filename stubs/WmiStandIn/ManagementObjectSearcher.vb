' STAND-IN, not WMI: stands for System.Management.ManagementObjectSearcher where the OS is not
' Windows. Get answers "SELECT * FROM Class" from the stand-in's XML file (see WmiRepository.vb).
Namespace System.Management
    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly _query As String

        ''' <summary>A query on the default namespace, root\cimv2.</summary>
        Public Sub New(queryString As String)
            Me.New("root\cimv2", queryString)
        End Sub

        ''' <summary>The stand-in serves one namespace, so the scope is not looked at.</summary>
        Public Sub New(scope As String, queryString As String)
            _query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return WmiRepository.Load().Query(_query)
        End Function

        ''' <summary>The stand-in holds nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
