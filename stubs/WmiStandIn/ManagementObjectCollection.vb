' STAND-IN, not WMI: stands for System.Management.ManagementObjectCollection, the instances a
' query or GetRelated returns, enumerated as ManagementObject.
Namespace System.Management
    Public Class ManagementObjectCollection
        Implements IEnumerable(Of ManagementObject), IDisposable

        Private ReadOnly _items As List(Of ManagementObject)

        Friend Sub New(items As IEnumerable(Of ManagementObject))
            _items = items.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ManagementObject) Implements IEnumerable(Of ManagementObject).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>The stand-in holds nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
