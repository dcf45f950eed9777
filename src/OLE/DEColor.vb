Namespace OLE

    ''' <summary>
    '''     The red-black tree colour of a compound file directory entry.
    ''' </summary>
    Public Enum DEColor As Byte
        Red = 0
        Black = 1
    End Enum

End Namespace
