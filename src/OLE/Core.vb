Namespace OLE

    ''' <summary>
    '''     The common base of the structured storage (compound file) objects.
    ''' </summary>
    Public MustInherit Class Core
    End Class

End Namespace
