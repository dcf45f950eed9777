Namespace SourceUtils
    ''' <summary>
    ''' Unknown is zero, so an unset SourceType field reads as Unknown.
    ''' </summary>
    Public Enum SourceType As Integer
        ' Note hex values allow for bitwise comparisons 
        Unknown = &H0
        EvfStream = &H1         ' E01, S01, and Ex01 files
        SegmentedStream = &H2   ' sgmtd_001 or similar with split files
        SingleStream = &H4      ' concatenated file (not sparse)
        DiskStream = &H8        ' filesystems written to disk or /dev/zero  is not sparse!)
        AFFStream = &H10        ' AFF files only (decreprated)
        Ex01Stream = &H20       ' former E01 file
        L01Stream = &H40        ' logical EnCase file 
        Lx01Stream = &H80       ' Zipped logical EnCase File
        Ad01Stream = &H100      ' Zipped linux dd's
        TarStream = &H200       ' random tar file
        ZipStream = &H400
    End Enum
End Namespace
