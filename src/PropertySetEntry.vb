''' <summary>
''' Pairs a property set's FMTID with its byte offset within the store.
''' </summary>
Public Class PropertySetEntry

    Public FMTID As Guid
    Public Offset As Integer

    Public Overrides Function ToString() As String
        Return String.Format("FMTID: {0} Offset: {1}", FMTID.ToString, Offset)
    End Function

End Class
