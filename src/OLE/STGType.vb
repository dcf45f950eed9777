Namespace OLE

    ''' <summary>
    '''     The object type of a compound file directory entry, as stored in the entry.
    ''' </summary>
    Public Enum STGType As Byte
        Invalid = 0
        Storage = 1
        Stream = 2
        LockBytes = 3
        [Property] = 4
        Root = 5
    End Enum

End Namespace
