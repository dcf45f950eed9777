Namespace OLE

    ''' <summary>
    '''     The type of a property value in a property set stream.
    ''' </summary>
    Public Enum VarType As Int32
        VT_NULL = 1
        VT_I2 = 2
        VT_I4 = 3
        VT_R4 = 4
        VT_R8 = 5
        VT_BOOL = 11
        VT_I1 = 16
        VT_UI1 = 17
        VT_UI2 = 18
        VT_UI4 = 19
        VT_I8 = 20
        VT_UI8 = 21
        VT_INT = 22
        VT_UINT = 23
        VT_LPSTR = 30
        VT_LPWSTR = 31
        VT_FILETIME = 64
        VT_BLOB = 65
        VT_CLSID = 72
        ''' <summary>
        '''     VT_VECTOR (&amp;H1000) Or VT_LPSTR: a vector of unpadded code page strings.
        ''' </summary>
        VtVecUnalignedLpstr = &H101E
        ''' <summary>
        '''     VT_VECTOR (&amp;H1000) Or VT_VARIANT (12): a vector of heading pairs.
        ''' </summary>
        VtVecHeadingPair = &H100C
    End Enum

End Namespace
