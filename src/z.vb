''' <summary>
''' Stands in for the project's hidden string table. It decodes nothing: every id gives Nothing,
''' so the calls that rest on a hidden string cannot do their part.
''' </summary>
Public Class z
    Public Shared Function ik(id As Integer) As String
        Return Nothing
    End Function
End Class
