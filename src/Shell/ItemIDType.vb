' Byte-backed codes for item ID kinds; Unknown takes &HFF, the largest Byte.
Namespace Shell
    Public Enum ItemIDType As Byte
        SerializedPropertyStore = &H0
        RootFolder = &H1F
        VolumeName = &H2F
        FolderEntry = &H31
        FileEntry = &H32
        Uri = &H61
        NetworkShare = &HC3
        Unknown = &HFF
    End Enum
End Namespace
