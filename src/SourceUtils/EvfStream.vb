Imports System.IO
Imports RENLAVO.Utilities.Compression

Namespace SourceUtils

    ''' <summary>
    ''' Presents the chunk data spread over a chain of EWF/LVF segment files (.E01, .S01, .L01 and
    ''' their successors) as one read-only, seekable stream. The constructor walks every section of
    ''' every segment in order, following each section's next offset and opening the next segment
    ''' file on a "next" section. Along the way it gathers acquisition metadata, volume geometry,
    ''' hashes, an optional logical file tree and one chunk-table entry per accepted table section.
    ''' From those it derives the data length, the chunk size and the last chunk's size, then keeps
    ''' one segment file open and one chunk decoded. Read, Seek and ReadChunk find the target chunk
    ''' number in chunkTables, swap segmentStream when the owning file changes and call
    ''' RefreshDataChunk, and Position is always chunkStartOffset plus chunkReadOffset. The LVF
    ''' helpers report which tree entries cover a data offset and rebuild entry paths from the
    ''' parent links set while loading.
    ''' </summary>
    Public Class EvfStream
        Inherits Stream

        ' Ex01 Format Specification on which this implementation is based.
        ' https://github.com/libyal/libewf/blob/main/documentation/Expert%20Witness%20Compression%20Format%20(EWF).asciidoc

        ' LV1 Format Specification on which this implementation is based.
        ' https://github.com/libyal/libevf/blob/main/documentation/Logical%20Volume%20File%20(LVF)%20format.asciidoc

        ' EVF sections are of variable type with a fixed Header of 76 bytes.  Data follows the 76 byte header
        ' for a size of the section Length bytes.  The Offset to the next section is at byte 16 of the header within
        ' a 64-bit integer.  The Section Type is an ASCII string of up to 16 Length located at byte 0 of the header,
        ' padded with null characters. Use GetEvfSectionType()
        '
        ' Byte  Size  Contents
        ' ------------------------
        ' 0     16    Null padded EVF Section Type in ASCII
        ' 16    8     Offset to next section
        ' 24    8     Size of the section in bytes
        ' 32    4     CheckSum of the section header
        ' 36    40    Padding
        Public Structure EvfSection
            ''' <summary>
            ''' Section type text from the first 16 header bytes, with trailing null characters
            ''' removed and lower-cased by ReadEvfSection, so GetEvfSectionType can match it
            ''' directly.
            ''' </summary>
            Public Name As String
            ''' <summary>
            ''' Absolute position in the same segment file where the following section header
            ''' starts; ProcessEvfFileHeader seeks there before reading the next section, so a
            ''' handler that stops short of a section's data does no harm.
            ''' </summary>
            Public NextOffset As Long
            ''' <summary>
            ''' Section size as stored in the header; the header readers subtract 76 from it, so it
            ''' counts the 76-byte header as well as the data that follows.
            ''' </summary>
            Public Length As Long
        End Structure

        ' Section types of an EVF file.
        Public Enum EvfSectionType As Integer

            ''' <summary>
            ''' Returned by GetEvfSectionType for any name it does not list; ProcessEvfFileHeader
            ''' does nothing for such a section and moves on through NextOffset.
            ''' </summary>
            Unknown = 0

            Header = 1

            Header2 = 2

            Volume = 3

            Disk = 4

            Sectors = 5

            Table = 6

            Table2 = 7

            [Next] = 8

            Hash = 9

            Digest = 10

            XDescription = 11

            XHash = 12

            Ltree = 13

            Data = 14

            Ltypes = 15

            Map = 16

            Incomplete = 17

            ' Done section indicating the end of the EVF file.
            Done = 18

        End Enum

        ''' <summary>
        ''' Chooses the leading extension letter in GetEVFExtension; ProcessEvfFileHeader picks it
        ''' from a first-segment extension of .e01, .s01 or .l01 and leaves Unknown otherwise, which
        ''' GetEVFExtension handles like ExpertWitness.
        ''' </summary>
        Public Enum ImageType As Integer

            Unknown = 0

            ExpertWitness = 1

            Smart = 2

            LogicalEvidence = 3

        End Enum

        ' used internally by the main Constructor
        Private Structure EvfAcquisitionData

            ''' <summary>
            ''' Backing field of IsDefault; a structure initialised with Nothing has it False, so
            ''' the constructor sets it True before any section is read.
            ''' </summary>
            Public DefaultFlag As Boolean

            ' UniqueDescription
            Public UniqueDescription As String

            ' Case Number
            Public CaseNumber As String

            ' EVIDENCE NUMBER
            Public EvidenceNumber As String

            ' Examiner Name
            Public ExaminerName As String

            ' NOTES
            Public Notes As String

            ' AcquisitionVersion
            Public AcquisitionVersion As String

            ' OSVersion
            Public OSVersion As String

            ' Acquisition Date
            Public DateAcquired As Date

            ' System Date
            Public DateSystem As Date

            ' Password Hash
            Public PasswordHash As String

            ' Compression
            Public Compression As String

            ' Model
            Public Model As String

            ' Serial Number
            Public SerialNumber As String

            ' Device label
            Public DeviceLabel As String

            ' Process identifier
            Public ProcessIdentifier As String

            Public UnknownDc As String

            Public SystemDateFormat As String

            ' True until the header values are read
            Public Property IsDefault As Boolean
                Get
                    Return DefaultFlag
                End Get
                Set(value As Boolean)
                    DefaultFlag = value
                End Set
            End Property

        End Structure

        ''' <summary>
        ''' Filled by ReadEvfVolumeSection from whichever volume or disk section comes first; its
        ''' sector and chunk values drive the chunk size and data length worked out in
        ''' ProcessEvfFileHeader.
        ''' </summary>
        Private Structure EVFTableVolume

            Public DefaultFlag As Boolean

            ' Value Name:  Media Type
            Public MediaType As Integer

            ' Value Name:  Chunk Count
            Public ChunkCount As Integer

            ' Value Name: Sectors per chunk
            Public SectorsPerChunk As Integer

            ' Value Name:  Bytes per sector
            Public BytesPerSector As Integer

            ' Value Name:  Sector Count
            Public SectorCount As Long

            ' Value Name:  Cylinders
            Public Cylinders As Integer

            ' Value Name:  Heads per cylinder
            Public HeadsPerCyl As Integer

            ' Value Name:  Sectors per cylinder
            Public SecPerCyl As Integer

            ' Value Name:  Media Flags
            Public MediaFlags As Integer

            ' Value Name:  Compression Level
            Public CompressionLevel As Integer

            ' Value Name:  Error Granularity
            Public ErrorGranularity As Integer

            ' Unique identifier
            Public GUID As System.Guid

            ''' <summary>
            ''' True when the values came from a disk section, False when they came from a volume
            ''' section.
            ''' </summary>
            Public IsPhysicalDisk As Boolean

            ' True until the volume values are read
            Public Property IsDefault As Boolean
                Get
                    Return DefaultFlag
                End Get
                Set(value As Boolean)
                    DefaultFlag = value
                End Set
            End Property

        End Structure

        ''' <summary>
        ''' The 16 bytes ReadEvfTable reads directly after a table section's 76-byte header.
        ''' </summary>
        Private Structure EVFTable

            ' The number of offsets in this section
            Public OffsetCount As Integer

            ' Base offset value
            Public TableBaseOffset As Long

        End Structure

        ''' <summary>
        ''' One entry per accepted table section, recording which global chunk numbers that table
        ''' covers and where its offset entries and chunk data lie.
        ''' </summary>
        Private Structure EvfChunkOffsets

            ''' <summary>
            ''' Segment file that holds both the table and the chunks it points to; a change of Path
            ''' between the current and target entries is what makes Read, Seek and ReadChunk reopen
            ''' segmentStream.
            ''' </summary>
            Public Path As String
            ''' <summary>
            ''' Absolute file position of the table's first 4-byte offset entry, set 100 bytes past
            ''' the start of the table section.
            ''' </summary>
            Public SectionStart As Long
            ''' <summary>
            ''' Position where the table's last chunk ends; RefreshDataChunk measures that chunk's
            ''' stored size against it because the table has no later entry to subtract from.
            ''' </summary>
            Public SectionEnd As Long
            ''' <summary>
            ''' Inclusive global chunk number of the table's last entry, with OffsetStart the first;
            ''' a 3000-entry table after a 1000-entry one covers 1000 to 3999.
            ''' </summary>
            Public OffsetEnd As Integer
            Public OffsetStart As Integer
            ''' <summary>
            ''' Added to the low 31 bits of each offset entry to form an absolute position in the
            ''' segment file.
            ''' </summary>
            Public BaseOffset As Long

        End Structure

        ''' <summary>
        ''' One record of the logical file tree built by ReadEvfLTreeSection; ParentIndex and
        ''' ChildIndexes are filled in afterwards by the two tree helpers.
        ''' </summary>
        Private Structure EvfTrackData

            ''' <summary>
            ''' Parsed from the "base_offset" field; GetLVFFileIndex uses it as the length of the
            ''' range that starts at TypeOffset.
            ''' </summary>
            Public StorageMedia As Long
            ''' <summary>
            ''' First number of the "offsets" field; GetLVFFileIndex ignores entries where it is 0.
            ''' </summary>
            Public FileIndex As Integer
            ''' <summary>
            ''' Second "offsets" token, parsed as hex; start of the entry's data range, and the
            ''' value that other entries' TypeOffset is matched against when building ChildIndexes.
            ''' </summary>
            Public StartOffset As Long
            ''' <summary>
            ''' Third "offsets" token, parsed as hex; GetLVFFileIndex adds it to StartOffset to get
            ''' the exclusive end of the range.
            ''' </summary>
            Public EndOffsetIndicator As Long
            Public Path As String
            ''' <summary>
            ''' Number of records that directly follow in depth-first order and belong to this
            ''' entry, taken from the record's IndexValue2.
            ''' </summary>
            Public SubEntryCount As Integer
            Public IsDeleted As Boolean
            ''' <summary>
            ''' Parsed from the "type" field; null when the field is missing or empty, in which case
            ''' the flag tests in GetLVFFileIndex and IsLVFFileDeleted come out False.
            ''' </summary>
            Public TypeFlags As Nullable(Of ULong)
            ''' <summary>
            ''' Parsed from "last_access_attempt"; when present, GetLVFFileOffset measures from it
            ''' instead of StartOffset, and ReadEvfLTreeSectionAddDataToTree looks it up among the
            ''' other entries' StartOffset values.
            ''' </summary>
            Public TypeOffset As Nullable(Of Long)
            ''' <summary>
            ''' Set by ReadEvfLTreeSectionAddDataToParent; it stays null for the root and for any
            ''' record past the counts walked, and a null value ends the upward walk in
            ''' GetLVFFilePath.
            ''' </summary>
            Public ParentIndex As Nullable(Of Integer)
            ''' <summary>
            ''' Indexes of entries whose TypeOffset equals this entry's StartOffset; null until the
            ''' first such entry is found.
            ''' </summary>
            Public ChildIndexes As List(Of Integer)

        End Structure

        ''' <summary>
        ''' Open segment file from which RefreshDataChunk reads both table entries and chunk bytes;
        ''' Read, Seek and ReadChunk dispose and replace it when the target table's Path differs
        ''' from the current one.
        ''' </summary>
        Private segmentStream As Stream
        ''' <summary>
        ''' Table entries in the order they were met across all segments, with OffsetStart and
        ''' OffsetEnd running on without gaps, so the list maps any global chunk number to its
        ''' table.
        ''' </summary>
        Private chunkTables As List(Of EvfChunkOffsets)
        Private firstSegmentFile As String = String.Empty
        ''' <summary>
        ''' Segment being scanned during loading; each new table copies it into Path, so it must
        ''' name the file the current section came from.
        ''' </summary>
        Private currentSegmentFile As String = String.Empty
        ''' <summary>
        ''' Total byte length of the data as fixed at the end of ProcessEvfFileHeader; Read returns
        ''' 0 once Position reaches it.
        ''' </summary>
        Private dataLength As Long = 0
        ''' <summary>
        ''' Byte position where the current chunk starts, or after a chunk has been read to its end,
        ''' where the next one starts; Position adds chunkReadOffset to it.
        ''' </summary>
        Private chunkStartOffset As Long = 0
        ''' <summary>
        ''' Bytes already consumed within the current chunk; Read resets it to 0 at a chunk end, and
        ''' ReadChunk sets it to the full chunk size.
        ''' </summary>
        Private chunkReadOffset As Integer = 0
        ''' <summary>
        ''' Global chunk number whose bytes sit in chunkBuffer; currentTableIndex names the
        ''' chunkTables entry that holds its offset entry.
        ''' </summary>
        Private currentChunkIndex As Integer = 0
        Private currentTableIndex As Integer = 0
        ''' <summary>
        ''' Decoded bytes of chunk currentChunkIndex, replaced by every RefreshDataChunk call;
        ''' ReadChunk returns this same array rather than a copy.
        ''' </summary>
        Private chunkBuffer As Byte() = Nothing
        ''' <summary>
        ''' SectorsPerChunk times BytesPerSector, e.g. 64 * 512 = 32768; Seek and the chunk
        ''' bookkeeping use it to turn a byte position into a chunk number and back.
        ''' </summary>
        Private standardChunkSize As Integer = 0
        ''' <summary>
        ''' Byte size of chunk lastChunkIndex, which may be shorter than standardChunkSize; every
        ''' other chunk is treated as full size.
        ''' </summary>
        Private lastChunkSize As Integer = 0
        Private lastChunkIndex As Integer = 0
        Private isCompressedImage As Boolean = False
        Private isPartial As Boolean = False
        Private isDisposed As Boolean
        ''' <summary>
        ''' Code page number passed when decoding the header section and the xdescription text;
        ''' header2 and ltree parsing pass 1252 directly instead.
        ''' </summary>
        Private ansiCodePage As Integer = 1252
        ''' <summary>
        ''' Assigning Nothing to a structure gives its zeroed default, so IsDefault is False here
        ''' until the constructor sets it.
        ''' </summary>
        Private acquisitionInfo As EvfAcquisitionData = Nothing
        Private volumeInfo As EVFTableVolume = Nothing
        Private md5Bytes As Byte()
        Private sha1Bytes As Byte()
        Private xDescriptionText As String = String.Empty
        Private trackEntries As List(Of EvfTrackData) = Nothing

        ''' <summary>
        ''' Checks the path, marks both info structures as unread and runs the whole load. Once it
        ''' returns, the stream is at position 0 with chunk 0 decoded, and any error raised while
        ''' loading passes out of the constructor.
        ''' </summary>
        Public Sub New(segmentFilePath As String)
            MyBase.New()

            If String.IsNullOrEmpty(segmentFilePath) Then
                Throw New ArgumentNullException(NameOf(segmentFilePath))
            Else
                ' This will throw FileNotFoundException if the active segment file does not exist.
                If Not File.Exists(segmentFilePath) Then
                    Throw New FileNotFoundException("File does not exist: " + segmentFilePath)
                End If

                ' Active Physical Segment file
                firstSegmentFile = segmentFilePath

                ' Default Object
                acquisitionInfo.IsDefault = True
                ' Both flags must be True before loading, because the header, header2, volume and
                ' disk handlers store results only while the flag is still True, and a zeroed
                ' structure starts False.
                volumeInfo.IsDefault = True

                ' Header and Data processing
                ProcessEvfFileHeader()

            End If

        End Sub

        ''' <summary>
        ''' This property and the three below are filled only from a header2 section and return
        ''' Nothing, not an empty string, when no header2 value supplied them.
        ''' </summary>
        Public ReadOnly Property ProcessId As String
            Get
                Return acquisitionInfo.ProcessIdentifier
            End Get
        End Property

        Public ReadOnly Property DeviceLabel() As String
            Get
                Return acquisitionInfo.DeviceLabel
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As String
            Get
                Return acquisitionInfo.SerialNumber
            End Get
        End Property

        Public ReadOnly Property Model() As String
            Get
                Return acquisitionInfo.Model
            End Get
        End Property

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides ReadOnly Property Length() As Long
            Get
                Return dataLength
            End Get
        End Property

        ''' <summary>
        ''' The getter is the same sum Read and Seek maintain; the setter goes through Seek from the
        ''' beginning, so it loads the target chunk too.
        ''' </summary>
        Public Overrides Property Position() As Long
            Get
                Return chunkStartOffset + chunkReadOffset
            End Get
            Set(value As Long)
                Seek(value, SeekOrigin.Begin)
            End Set
        End Property

        ''' <summary>
        ''' This property and the other text properties below trim the stored value and turn Nothing
        ''' or an empty value into String.Empty.
        ''' </summary>
        Public ReadOnly Property CaseNumber() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.CaseNumber) Then
                    Return acquisitionInfo.CaseNumber.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' Size of every chunk except the last, which can be smaller (see lastChunkSize).
        ''' </summary>
        Public ReadOnly Property ChunkSize() As Long
            Get
                Return standardChunkSize
            End Get
        End Property

        ''' <summary>
        ''' Counts the chunks reachable through the tables, i.e. the last OffsetEnd + 1, which can
        ''' be lower than TotalChunks from the volume section for a partial image; needs at least
        ''' one table.
        ''' </summary>
        Public ReadOnly Property ChunkCount() As Long
            Get
                Return chunkTables(chunkTables.Count - 1).OffsetEnd + 1
            End Get
        End Property

        Public ReadOnly Property Examiner() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.ExaminerName) Then
                    Return acquisitionInfo.ExaminerName.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        Public ReadOnly Property EvidenceNumber() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.EvidenceNumber) Then
                    Return acquisitionInfo.EvidenceNumber.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        Public ReadOnly Property UniqueDescription() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.UniqueDescription) Then
                    Return acquisitionInfo.UniqueDescription.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' Keeps Date's default value when the date field is missing, zero, negative or unparsable.
        ''' </summary>
        Public ReadOnly Property DateAcquired() As Date
            Get
                Return acquisitionInfo.DateAcquired
            End Get
        End Property

        Public ReadOnly Property DateSystem() As Date
            Get
                Return acquisitionInfo.DateSystem
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.Notes) Then
                    Return acquisitionInfo.Notes.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        Public ReadOnly Property AcquisitionVersion() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.AcquisitionVersion) Then
                    Return acquisitionInfo.AcquisitionVersion.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        Public ReadOnly Property OSVersion() As String
            Get
                If Not String.IsNullOrEmpty(acquisitionInfo.OSVersion) Then
                    Return acquisitionInfo.OSVersion.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' Holds the bytes from the hash section or an xhash MD5 entry, whichever came later in the
        ''' file; a hash made only of zero bytes is reported as empty.
        ''' </summary>
        Public ReadOnly Property MD5Hash() As String
            Get
                If md5Bytes IsNot Nothing Then
                    If Not IsAllZeros(md5Bytes) Then
                        Return BitConverter.ToString(md5Bytes)
                    Else
                        Return String.Empty
                    End If

                Else
                    Return String.Empty
                End If

            End Get
        End Property

        Public ReadOnly Property SHA1Hash() As String
            Get
                If sha1Bytes IsNot Nothing Then
                    If Not IsAllZeros(sha1Bytes) Then
                        Return BitConverter.ToString(sha1Bytes)
                    Else
                        Return String.Empty
                    End If

                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' True only when the header's "md" value is exactly "fast" or "best". Chunk decoding does
        ''' not rely on it, because RefreshDataChunk reads compression from each offset entry.
        ''' </summary>
        Public ReadOnly Property Compressed() As Boolean
            Get
                Return isCompressedImage
            End Get
        End Property

        Public ReadOnly Property SectorsPerChunk() As Integer
            Get
                Return volumeInfo.SectorsPerChunk
            End Get
        End Property

        Public ReadOnly Property BytesPerSector() As Integer
            Get
                Return volumeInfo.BytesPerSector
            End Get
        End Property

        Public ReadOnly Property IsPhysicalDisk() As Boolean
            Get
                Return volumeInfo.IsPhysicalDisk
            End Get
        End Property

        Public ReadOnly Property TotalSectors() As Long
            Get
                Return volumeInfo.SectorCount
            End Get
        End Property

        ''' <summary>
        ''' Taken from the volume or disk section, unlike ChunkCount, which is counted from the
        ''' tables.
        ''' </summary>
        Public ReadOnly Property TotalChunks() As Integer
            Get
                Return volumeInfo.ChunkCount
            End Get
        End Property

        ''' <summary>
        ''' Guid's default text form wrapped in braces.
        ''' </summary>
        Public ReadOnly Property Guid() As String
            Get
                Return "{" + volumeInfo.GUID.ToString() + "}"
            End Get
        End Property

        ''' <summary>
        ''' Returned as stored, without trimming; Nothing when no header supplied it.
        ''' </summary>
        Public ReadOnly Property PasswordHash() As String
            Get
                Return acquisitionInfo.PasswordHash
            End Get
        End Property

        Public ReadOnly Property Compression() As String
            Get
                Return acquisitionInfo.Compression
            End Get
        End Property

        Public ReadOnly Property XDescription() As String
            Get
                If Not String.IsNullOrEmpty(xDescriptionText) Then
                    Return xDescriptionText.Trim()
                Else
                    Return String.Empty
                End If

            End Get
        End Property

        ''' <summary>
        ''' Set when the last table's OffsetEnd + 1 differs from the volume's ChunkCount; every
        ''' chunk is then treated as full size.
        ''' </summary>
        Public ReadOnly Property IsPartialAcquisition As Boolean
            Get
                Return isPartial
            End Get
        End Property

        ''' <summary>
        ''' Media type 14 also selects the separate last-chunk size computation in
        ''' ProcessEvfFileHeader.
        ''' </summary>
        Public ReadOnly Property IsLogicalEvidence() As Boolean
            Get
                If volumeInfo.MediaType = 14 Then
                    Return True
                Else
                    Return False
                End If

            End Get
        End Property

        ''' <summary>
        ''' Copies from the decoded chunkBuffer and moves to the next chunk until count bytes are
        ''' copied or the last chunk is reached. Each chunk boundary crossed advances
        ''' currentChunkIndex, steps to the next table when needed and decodes the new chunk through
        ''' RefreshDataChunk. It may return fewer bytes than asked only at the end of the data.
        ''' </summary>
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Dim buffOffset As Integer = offset
            Dim countRemaining As Integer = count
            Dim readLen As Integer = 0

            ' True only for the first chunk of a call, where copying starts at chunkReadOffset and
            ' must stop at the chunk's expected size; later chunks start at 0 and copy up to their
            ' buffer length.
            Dim chunkLengthCanChange As Boolean = True

            If buffer Is Nothing Then
                Throw New ArgumentNullException()
            End If

            If offset + count > buffer.Length Then
                Throw New ArgumentException()
            End If

            If offset < 0 Or count < 0 Then
                Throw New ArgumentOutOfRangeException()
            End If

            ' Also covers a position left past the end by Seek, so reads there return 0 without
            ' touching a chunk.
            If count = 0 OrElse chunkStartOffset + chunkReadOffset >= dataLength Then
                Return 0
            End If

            Dim chunkOffset As Integer = chunkReadOffset

            Do

                ' Length of the decoded chunk; for a chunk stored short this can differ from the
                ' expected chunk size.
                Dim chunkLength As Integer = chunkBuffer.Length

                Dim chunkSize As Integer

                ' Only chunk lastChunkIndex uses the smaller size, so every earlier chunk boundary
                ' falls on a multiple of standardChunkSize.
                If currentChunkIndex = lastChunkIndex Then
                    chunkSize = lastChunkSize
                Else
                    chunkSize = standardChunkSize
                End If

                If chunkLengthCanChange Then
                    ' With chunkSize 32768 and chunkOffset 32760, at most 8 bytes can come from
                    ' this chunk.
                    If chunkLength > chunkSize - chunkOffset Then
                        chunkLength = chunkSize - chunkOffset
                    End If
                End If

                If chunkLength > countRemaining Then
                    ' Don't overflow the buffer if the chunk is larger than the buffer.
                    chunkLength = countRemaining
                End If

                ' Copy from the data buffer into the output buffer.
                Array.Copy(chunkBuffer, chunkOffset, buffer, buffOffset, chunkLength)

                readLen += chunkLength
                buffOffset += chunkLength

                ' Reading to the chunk end adds the whole chunk to chunkStartOffset and clears
                ' chunkReadOffset; starting at 32760 in chunk 0 and copying 8 bytes leaves
                ' chunkStartOffset 32768 and chunkReadOffset 0.
                If chunkOffset + chunkLength < chunkSize Then
                    ' Move the offset by the distance copied
                    chunkReadOffset += chunkLength
                Else
                    ' End of the chunk, reset the offset for the next chunk
                    chunkStartOffset += chunkOffset + chunkLength
                    chunkReadOffset = 0
                End If

                ' Reduce countRemaining by the chunk length copied
                countRemaining -= chunkLength

                ' Exit if countRemaining is zero and the chunk is not finished, or at the last chunk.
                If (countRemaining = 0 And chunkReadOffset > 0) OrElse currentChunkIndex = lastChunkIndex Then
                    ' At the last chunk the loop stops even when bytes are still wanted, which is
                    ' what ends reads at dataLength.
                    Exit Do
                End If

                ' Set the chunk start offset for the next chunk
                If chunkLengthCanChange Then
                    ' Every later chunk is copied from its first byte.
                    chunkOffset = 0
                    chunkLengthCanChange = False
                End If

                ' Set up for the next chunk
                currentChunkIndex += 1

                ' Reset the decompressed chunk to null
                chunkBuffer = Nothing

                ' Read moves exactly one chunk at a time, and consecutive tables cover consecutive
                ' chunk numbers, so one step of currentTableIndex reaches the table that holds the
                ' new chunk.
                If currentChunkIndex < chunkTables(currentTableIndex).OffsetStart OrElse currentChunkIndex > chunkTables(currentTableIndex).OffsetEnd Then
                    currentTableIndex += 1
                    ' If passing from one file segment to another
                    If chunkTables(currentTableIndex - 1).Path <> chunkTables(currentTableIndex).Path Then
                        ' close previous stream
                        segmentStream.Dispose()
                        segmentStream = Nothing
                        ' open next stream
                        segmentStream = New FileStream(chunkTables(currentTableIndex).Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    End If

                End If

                ' Read and decompress each chunk as required
                RefreshDataChunk()

                ' Exit if countRemaining is zero
                If countRemaining = 0 Then
                    ' A read ending exactly on a chunk boundary has already decoded the next chunk
                    ' here, so chunkBuffer matches the advanced chunkStartOffset.
                    Exit Do
                End If
            Loop

            ' Example: at position 32760 with 32768-byte chunks, asking for 16 bytes copies 8 from
            ' chunk 0 and 8 from chunk 1, returns 16 and leaves Position at 32776.
            Return readLen

        End Function

        ''' <summary>
        ''' Turns the target into a chunk number and an offset inside that chunk. It reuses
        ''' chunkBuffer when the chunk is already loaded; otherwise it finds the covering table,
        ''' swaps the segment file if needed and decodes that chunk. Negative targets throw
        ''' IOException.
        ''' </summary>
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Dim i As Integer
            Dim absIndex As Long
            Select Case origin
                Case SeekOrigin.Begin
                    absIndex = offset
                Case SeekOrigin.Current
                    absIndex = chunkStartOffset + chunkReadOffset + offset
                Case SeekOrigin.End
                    absIndex = dataLength + offset
            End Select

            If absIndex < 0 Then
                Throw New IOException("Seek before begin of file")
            End If

            ' For absIndex 100000 and 32768-byte chunks this gives chunk 3 with 1696 bytes into
            ' it, since 3 * 32768 = 98304.
            Dim chunkNumber As Integer = CInt(absIndex \ standardChunkSize)
            Dim offsetInChunk As Integer = CInt(absIndex Mod standardChunkSize)

            ' Targets at or past the end are kept on the last chunk with an offset that may exceed
            ' its size; e.g. with lastChunkIndex 9, absIndex 10 * 32768 + 100 becomes chunk 9 at
            ' offset 32868, so Position still equals absIndex and Read returns 0.
            If absIndex >= dataLength Then
                ' Use last chunk size
                offsetInChunk += (chunkNumber - lastChunkIndex) * standardChunkSize
                ' Seek to the last chunk
                chunkNumber = lastChunkIndex
            End If

            ' The chunk is already decoded, so only the two position fields change.
            If chunkNumber = currentChunkIndex Then
                Dim tmpTotalReadBytes As Long = currentChunkIndex * CLng(standardChunkSize)
                If chunkStartOffset <> tmpTotalReadBytes Then
                    chunkStartOffset = tmpTotalReadBytes
                End If

                chunkReadOffset = offsetInChunk
                Return chunkStartOffset + chunkReadOffset
            Else
                ' A linear scan over the tables; if no table covers chunkNumber, nothing changes
                ' and the current Position is returned.
                For i = 0 To chunkTables.Count - 1
                    If chunkNumber >= chunkTables(i).OffsetStart AndAlso chunkNumber <= chunkTables(i).OffsetEnd Then
                        ' Compared with the file of the table in use before currentTableIndex is
                        ' updated, so a table in the same segment keeps the open stream.
                        If i <> currentTableIndex AndAlso chunkTables(i).Path <> chunkTables(currentTableIndex).Path Then
                            ' close previous stream
                            segmentStream.Dispose()
                            segmentStream = Nothing
                            ' open next stream
                            segmentStream = New FileStream(chunkTables(i).Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        End If

                        ' save seek chunk
                        currentTableIndex = i
                        currentChunkIndex = chunkNumber

                        ' load seek chunk
                        RefreshDataChunk()

                        ' Chunk starts are multiples of standardChunkSize because only the last
                        ' chunk can be shorter.
                        chunkStartOffset = CLng(currentChunkIndex) * CLng(standardChunkSize)
                        chunkReadOffset = offsetInChunk
                        Exit For
                    End If

                Next

                Return chunkStartOffset + chunkReadOffset
            End If

        End Function

        ''' <summary>
        ''' Length cannot change; the call is accepted and ignored.
        ''' </summary>
        Public Overrides Sub SetLength(value As Long)
        End Sub

        ''' <summary>
        ''' Matches CanWrite being False; written bytes are discarded without an exception.
        ''' </summary>
        Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        End Sub

        ''' <summary>
        ''' Returns the decoded bytes of chunk chunkNumber and leaves Position at that chunk's end.
        ''' It uses the same table lookup and segment switching as Seek, and the returned array is
        ''' chunkBuffer itself.
        ''' </summary>
        Public Function ReadChunk(chunkNumber As Integer) As Byte()
            Dim i As Integer

            If chunkNumber = currentChunkIndex Then
                Dim len As Integer

                If currentChunkIndex = lastChunkIndex Then
                    len = lastChunkSize
                Else
                    len = standardChunkSize
                End If

                chunkStartOffset = currentChunkIndex * CLng(standardChunkSize)
                ' With chunkReadOffset equal to the chunk size, the next Read copies nothing more
                ' from this chunk and continues with chunk chunkNumber + 1.
                chunkReadOffset = len

                Return chunkBuffer
            Else
                For i = 0 To chunkTables.Count - 1
                    If chunkNumber >= chunkTables(i).OffsetStart AndAlso chunkNumber <= chunkTables(i).OffsetEnd Then
                        If i <> currentTableIndex AndAlso chunkTables(i).Path <> chunkTables(currentTableIndex).Path Then
                            ' close previous stream
                            segmentStream.Dispose()
                            segmentStream = Nothing
                            ' open next stream
                            segmentStream = New FileStream(chunkTables(i).Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        End If

                        ' save seek chunk
                        currentTableIndex = i
                        currentChunkIndex = chunkNumber

                        ' load seek chunk
                        RefreshDataChunk()

                        Dim len As Integer

                        If currentChunkIndex = lastChunkIndex Then
                            len = lastChunkSize
                        Else
                            len = standardChunkSize
                        End If

                        chunkStartOffset = currentChunkIndex * CLng(standardChunkSize)
                        chunkReadOffset = len

                        Exit For
                    End If

                Next

                ' When no table covers chunkNumber, this is the buffer of the chunk that was
                ' already current, and the position fields are unchanged.
                Return chunkBuffer
            End If

        End Function

        ''' <summary>
        ''' Lists the tree entries whose data covers offset, either in the main range [StartOffset,
        ''' StartOffset + EndOffsetIndicator) or, for entries flagged with &amp;H4000000, in
        ''' [TypeOffset, TypeOffset + StorageMedia). Entries with FileIndex 0 are never returned.
        ''' </summary>
        Public Function GetLVFFileIndex(offset As Long) As List(Of Integer)
            Dim lIndex As List(Of Integer)
            If trackEntries Is Nothing OrElse trackEntries.Count = 0 Then
                Return Nothing
            Else
                lIndex = New List(Of Integer)
            End If

            For i As Integer = 0 To trackEntries.Count - 1
                If trackEntries(i).FileIndex <> 0 Then
                    ' File within scope
                    If offset >= trackEntries(i).StartOffset AndAlso offset < trackEntries(i).StartOffset + trackEntries(i).EndOffsetIndicator Then
                        lIndex.Add(i)
                    Else
                        ' File may have a slack area with data to be extracted
                        If trackEntries(i).TypeFlags.HasValue AndAlso (trackEntries(i).TypeFlags And &H4000000UL).Value <> 0UL Then
                            ' When TypeOffset is null, these lifted comparisons give Nothing,
                            ' which If treats as False.
                            If offset >= trackEntries(i).TypeOffset AndAlso offset < trackEntries(i).TypeOffset + trackEntries(i).StorageMedia Then
                                lIndex.Add(i)
                            End If
                        End If
                    End If
                End If
            Next

            ' No match returns Nothing rather than an empty list, just as a missing tree does.
            If lIndex.Count > 0 Then
                Return lIndex
            Else
                Return Nothing
            End If

        End Function

        ''' <summary>
        ''' Builds a path by following ParentIndex from the entry up to one with no parent and
        ''' joining the names root first. It returns Nothing when there is no tree and String.Empty
        ''' for an index out of range.
        ''' </summary>
        Public Function GetLVFFilePath(index As Integer) As String
            If trackEntries Is Nothing OrElse trackEntries.Count = 0 Then
                Return Nothing
            ElseIf index < 0 OrElse index > trackEntries.Count - 1 Then
                Return String.Empty
            End If

            Dim track As EvfTrackData = trackEntries(index)

            Dim pathParts As New List(Of String)
            pathParts.Add(track.Path)

            ' Climbs one level per loop; the root's own name is the first path part.
            While track.ParentIndex.HasValue
                track = trackEntries(track.ParentIndex.Value)
                pathParts.Add(track.Path)
            End While

            ' Reverse for start to end ordering
            pathParts.Reverse()

            ' Parts "root", "docs" and "a.txt" combine to root, docs, a.txt joined with the
            ' platform's directory separator.
            Return Path.Combine(pathParts.ToArray())

        End Function

        ''' <summary>
        ''' Converts a data offset into an offset relative to the entry's base, which is TypeOffset
        ''' when present and StartOffset otherwise; e.g. StartOffset 4096 and offset 5000 give 904.
        ''' Returns -1 for no tree or a bad index.
        ''' </summary>
        Public Function GetLVFFileOffset(index As Integer, offset As Long) As Long
            If trackEntries Is Nothing OrElse trackEntries.Count = 0 Then
                Return -1
            ElseIf index < 0 OrElse index > trackEntries.Count - 1 Then
                Return -1
            Else
                If trackEntries(index).TypeOffset.HasValue Then
                    Return offset - trackEntries(index).TypeOffset.Value
                Else
                    Return offset - trackEntries(index).StartOffset
                End If
            End If
        End Function

        ''' <summary>
        ''' Answers from bit 128 of TypeFlags, not from the IsDeleted field. Returning Nothing from
        ''' a Boolean function yields False, so a missing tree or a bad index reports False.
        ''' </summary>
        Public Function IsLVFFileDeleted(index As Integer) As Boolean
            If trackEntries Is Nothing OrElse trackEntries.Count = 0 Then
                Return Nothing
            ElseIf index < 0 OrElse index > trackEntries.Count - 1 Then
                Return Nothing
            End If

            If trackEntries(index).TypeFlags.HasValue AndAlso (trackEntries(index).TypeFlags And 128UL).Value <> 0UL Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Builds the extension for a segment number: ".E01" to ".E99" for 1 to 99, then three
        ''' letters starting at ".EAA" for 100. S and L images start from "S" and "L" instead of
        ''' "E". Numbers outside 1 to 6859 give an empty string.
        ''' </summary>
        Public Shared Function GetEVFExtension(segmentNumber As Integer, imageType As ImageType) As String

            Dim sResult As String = String.Empty
            Dim iLowerBound As Integer = 69 ' UC "E"
            Dim sExt As String = "E" ' Value will be "E", "S", or "L"
            Dim sA As String = "A"
            Dim sB As String = "B"

            Select Case imageType
                Case EvfStream.ImageType.Smart
                    sExt = "S"
                    iLowerBound = 83 ' UC "S"
                Case EvfStream.ImageType.LogicalEvidence
                    sExt = "L"
                    iLowerBound = 76 ' UC "L"
            End Select

            ' Examples for ExpertWitness: 7 gives ".E07", 100 gives ".EAA", 101 gives ".EAB", 775
            ' gives ".EZZ" and 776 gives ".FAA".
            Select Case segmentNumber
                Case 1 To 99
                    sResult = "." & sExt & segmentNumber.ToString("00")
                Case 100 To 775
                    ' The first letter advances once every 676 (26 * 26) numbers, the middle
                    ' letter once every 26 within each block, and the last letter cycles through A
                    ' to Z.
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 100) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 776 To 1451
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 776) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 1452 To 2127
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 1452) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 2128 To 2803
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 2128) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 2804 To 3479
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 2804) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 3480 To 4155
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 3480) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 4156 To 4831
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 4156) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 4832 To 5507
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 4832) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 5508 To 6183
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 5508) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
                Case 6184 To 6859
                    sExt = Convert.ToChar(((segmentNumber - 100) \ 676) + iLowerBound)
                    sA = Convert.ToChar(((segmentNumber - 6184) \ 26) + 65)
                    sB = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
                    sResult = "." & sExt & sA & sB
            End Select

            ' Still empty for a number outside every range, including 0 and negatives.
            Return sResult

        End Function

        ''' <summary>
        ''' Maps a section name to its type, ignoring case; it expects the trailing nulls to be
        ''' stripped already, which ReadEvfSection does.
        ''' </summary>
        Public Shared Function GetEvfSectionType(sectionName As String) As EvfSectionType
            ' This lower case string should be null terminated in 16 characters
            Select Case sectionName.ToLowerInvariant()
                Case "header"
                    Return EvfSectionType.Header
                Case "header2"
                    Return EvfSectionType.Header2
                Case "volume"
                    Return EvfSectionType.Volume
                Case "disk"
                    Return EvfSectionType.Disk
                Case "sectors"
                    Return EvfSectionType.Sectors
                Case "table"
                    Return EvfSectionType.Table
                Case "table2"
                    Return EvfSectionType.Table2
                Case "next"
                    Return EvfSectionType.Next
                Case "hash"
                    Return EvfSectionType.Hash
                Case "digest"
                    Return EvfSectionType.Digest
                Case "xdescription"
                    Return EvfSectionType.XDescription
                Case "xhash"
                    Return EvfSectionType.XHash
                Case "ltree"
                    Return EvfSectionType.Ltree
                Case "data"
                    Return EvfSectionType.Data
                Case "ltypes"
                    Return EvfSectionType.Ltypes
                Case "map"
                    Return EvfSectionType.Map
                Case "incomplete"
                    Return EvfSectionType.Incomplete
                Case "done"
                    Return EvfSectionType.Done
                Case Else
                    Return EvfSectionType.Unknown
            End Select

        End Function

        ''' <summary>
        ''' Scans every section of every segment file, fills the metadata fields and chunkTables,
        ''' then derives chunk sizes and dataLength and opens the first segment for reading. The
        ''' loop ends only on a done or incomplete section, so a chain without one runs until a read
        ''' fails.
        ''' </summary>
        Private Sub ProcessEvfFileHeader()
            Dim segmentNumber As Integer
            Dim hasData As Boolean
            Dim sectionStart As Long

            Dim currentSection As EvfSection = Nothing
            Dim evfHeader2 As Boolean = False
            Dim evfHeader2Alt As Boolean = False
            ' Left Unknown for any other extension; the next-segment names are then built with the
            ' "E" letter.
            Dim segmentImageType As ImageType = ImageType.Unknown

            ' Presets the segment file names for the EvfStream
            currentSegmentFile = firstSegmentFile
            ' Get next segment base and file name without the extension
            Dim fName As String = Path.GetFileNameWithoutExtension(currentSegmentFile)
            ' Get the directory
            Dim dirName As String = Path.GetDirectoryName(currentSegmentFile)
            ' Get the active segment file extension
            Dim ext As String = Path.GetExtension(currentSegmentFile).ToLowerInvariant()
            ' Get the image type from the file extension
            Select Case ext
                Case ".e01"
                    segmentImageType = ImageType.ExpertWitness
                Case ".s01"
                    segmentImageType = ImageType.Smart
                Case ".l01"
                    segmentImageType = ImageType.LogicalEvidence
            End Select

            ' Start with the first segment
            segmentNumber = 0
            sectionStart = 0
            hasData = False

            ' The chunk tables store the path, section start, section end, first and last chunk and base offset
            chunkTables = New List(Of EvfChunkOffsets)

            ' Start the file reader, read mode
            Dim r As BinaryReader = New BinaryReader(New FileStream(currentSegmentFile, FileMode.Open, FileAccess.Read, FileShare.Read))

            ' Current section type
            Dim sectionType As EvfSectionType = EvfSectionType.Unknown

            ' Each pass reads one section header and dispatches on its type; handlers may consume
            ' any part of the section data because the next pass seeks by NextOffset.
            Do
                sectionStart = r.BaseStream.Position

                ' Position 0 means a freshly opened segment, whose 13-byte file header comes
                ' before the first section and supplies the segment number used to name the next
                ' file.
                If sectionStart = 0 Then
                    ' First section of a segment, read the file signature
                    segmentNumber = ProcessEvfFileSignature(r)
                Else
                    ' A section ends where its header says the next one begins, so the reader
                    ' jumps there however many data bytes the handler read.
                    If (sectionStart <> currentSection.NextOffset) Then
                        r.BaseStream.Seek(currentSection.NextOffset, SeekOrigin.Begin)
                    End If
                End If

                ' In turn, set the section start and get the EVF section type
                sectionStart = r.BaseStream.Position

                ' Read the next sections for each segment
                currentSection = ReadEvfSection(r)
                ' The type is found from the header name alone, so section data is read only by
                ' the matching handler.
                sectionType = GetEvfSectionType(currentSection.Name)

                Select Case sectionType
                    Case EvfSectionType.Header
                        ' A header section fills the metadata only while nothing has filled it yet
                        ' and no header2 section has been seen; the first section that yields
                        ' values wins.
                        If acquisitionInfo.IsDefault AndAlso Not evfHeader2 Then
                            acquisitionInfo = ReadEvfSectionHeader(r, currentSection.Length)
                        End If
                    Case EvfSectionType.Header2
                        evfHeader2 = True
                        ' A header2 section also loses to values already stored, such as those
                        ' from an earlier header section.
                        If acquisitionInfo.IsDefault Then
                            acquisitionInfo = ReadEvfSectionHeader2(r, currentSection.Length)
                        End If
                    Case EvfSectionType.Volume
                        ' Only the first volume or disk section is kept.
                        If volumeInfo.IsDefault Then
                            volumeInfo = ReadEvfVolumeSection(r, sectionType)
                        End If
                    Case EvfSectionType.Disk
                        If volumeInfo.IsDefault Then
                            volumeInfo = ReadEvfVolumeSection(r, sectionType)
                        End If
                    Case EvfSectionType.Sectors
                        ' Once set, hasData stays True for every later table, including tables in
                        ' later segments.
                        hasData = True
                    Case EvfSectionType.XDescription
                        xDescriptionText = ReadEvfXDescription(r, CInt(currentSection.Length))
                    Case EvfSectionType.Table, EvfSectionType.Table2
                        ' After the first table of either kind, every table2 section is skipped
                        ' while later table sections are still recorded.
                        If sectionType <> EvfSectionType.Table2 OrElse Not evfHeader2Alt Then
                            evfHeader2Alt = True
                            Dim tableInfo As EVFTable = ReadEvfTable(r)

                            ' Store information about the section offsets
                            Dim EvfOffsets As New EvfChunkOffsets

                            ' The offsets array follows the section header and the table header
                            EvfOffsets.SectionStart = sectionStart + 100
                            ' Must be the file the reader currently has open, since
                            ' RefreshDataChunk reads both the entries and the chunks from this
                            ' path.
                            EvfOffsets.Path = currentSegmentFile

                            EvfOffsets.BaseOffset = tableInfo.TableBaseOffset

                            ' When a sectors section was seen, the last chunk ends where this
                            ' table section begins; otherwise the chunk data is taken to lie
                            ' inside the table section and end at its stated length.
                            If hasData Then
                                EvfOffsets.SectionEnd = sectionStart
                            Else
                                EvfOffsets.SectionEnd = sectionStart + currentSection.Length
                            End If

                            ' Count the offsets in prior sections, not the current table section
                            If chunkTables.Count = 0 Then
                                EvfOffsets.OffsetStart = 0
                                ' First table: chunks 0 to OffsetCount - 1.
                                EvfOffsets.OffsetEnd = tableInfo.OffsetCount - 1
                            Else
                                ' Later tables continue the numbering, e.g. after OffsetEnd 999 a
                                ' 3000-entry table gets 1000 to 3999.
                                EvfOffsets.OffsetStart = chunkTables(chunkTables.Count - 1).OffsetEnd + 1
                                EvfOffsets.OffsetEnd = chunkTables(chunkTables.Count - 1).OffsetEnd + tableInfo.OffsetCount
                            End If

                            chunkTables.Add(EvfOffsets)

                        End If
                    ' Switches the reader to the next segment file; the new file starts at
                    ' position 0, so the next pass reads its file header.
                    Case EvfSectionType.[Next]

                        ' The segment is exhausted, move to the next segment
                        r.Close()

                        ' Append the segment number to the file name, in the letter case of the first segment's extension
                        Dim nextExt As String = GetEVFExtension(segmentNumber + 1, segmentImageType)
                        ' ext is lower-cased, so the comparison holds only when the first
                        ' segment's extension was written in lower case: "image.e01" leads to
                        ' "image.e02", while "image.E01" leads to "image.E02".
                        currentSegmentFile = Path.Combine(dirName, fName + If(Path.GetExtension(firstSegmentFile) = ext, nextExt.ToLowerInvariant(), nextExt))

                        Try
                            ' Open the next segment
                            r = New BinaryReader(New FileStream(currentSegmentFile, FileMode.Open, FileAccess.Read, FileShare.Read))
                        Catch e As FileNotFoundException
                            ' A missing next segment stops the load with a FileNotFoundException
                            ' carrying the same message.
                            Throw New FileNotFoundException(e.Message)
                        End Try

                        ' Start the new segment from its beginning
                        currentSection.NextOffset = 0

                    ' A later xhash section can replace the value read here.
                    Case EvfSectionType.Hash
                        ' Read the MD5 hash section
                        md5Bytes = ReadEvfHashSection(r)
                    Case EvfSectionType.Digest
                        ' Read the SHA1 hash section
                        sha1Bytes = ReadEvfDigestSection(r)
                    Case EvfSectionType.XHash
                        ReadEvfXHashSection(r)
                    Case EvfSectionType.Ltree
                        ' ReadEvfLTreeSection can return Nothing, and both tree helpers return
                        ' early in that case.
                        trackEntries = ReadEvfLTreeSection(r, currentSection.Length)
                        ReadEvfLTreeSectionAddDataToTree()
                        ReadEvfLTreeSectionAddDataToParent()
                    Case EvfSectionType.Data
                End Select

            Loop While (sectionType <> EvfSectionType.Done AndAlso sectionType <> EvfSectionType.Incomplete)

            ' This reader belongs to the last scanned segment; chunk reading later opens its own
            ' stream.
            r.Close()

            ' Discover Compression
            If acquisitionInfo.Compression = "fast" OrElse acquisitionInfo.Compression = "best" Then
                ' Only these two "md" values mark the image as compressed.
                isCompressedImage = True
            Else
                isCompressedImage = False
            End If

            ' Compute the length of the data
            If volumeInfo.MediaType = 14 Then
                ' Media type 14 (IsLogicalEvidence) takes the last chunk's size from the stored
                ' offsets instead of the sector count.
                standardChunkSize = volumeInfo.SectorsPerChunk * volumeInfo.BytesPerSector

                ' Position of the offset of the last chunk
                Dim indicatorOffset As Long = (chunkTables(chunkTables.Count - 1).OffsetEnd - chunkTables(chunkTables.Count - 1).OffsetStart) * 4 _
                                + chunkTables(chunkTables.Count - 1).SectionStart

                ' The last chunk's entry lies (OffsetEnd - OffsetStart) * 4 bytes past
                ' SectionStart; a 10-entry table puts it 36 bytes in.
                Dim indicator As Long

                Using indicatorReader As New BinaryReader(New FileStream(chunkTables(chunkTables.Count - 1).Path, FileMode.Open, FileAccess.Read, FileShare.Read))

                    ' Move to indicator
                    indicatorReader.BaseStream.Seek(indicatorOffset, SeekOrigin.Begin)
                    indicator = indicatorReader.ReadInt32()

                    ' Close file
                    indicatorReader.Close()
                End Using

                ' The entry is read as Int32, so a set top bit makes it negative and the shift
                ' result nonzero; such an entry is treated as a full-size chunk.
                If indicator >> 31 = 0 Then
                    Dim sectionEnd As Long = indicator + chunkTables(chunkTables.Count - 1).BaseOffset
                    ' Uncompressed entry: the size is the distance to SectionEnd minus the 4
                    ' checksum bytes, e.g. SectionEnd 7172 and entry 4096 with base 0 give 3072.
                    lastChunkSize = CInt(chunkTables(chunkTables.Count - 1).SectionEnd - sectionEnd - 4)
                Else
                    lastChunkSize = standardChunkSize
                End If

                ' End of the data
                lastChunkIndex = chunkTables(chunkTables.Count - 1).OffsetEnd
                ' Chunk 9 of 32768-byte chunks with a 3072-byte last chunk gives 9 * 32768 + 3072
                ' = 297984 bytes.
                dataLength = CLng(lastChunkIndex) * CLng(standardChunkSize) + lastChunkSize

            ElseIf chunkTables.Count > 0 AndAlso chunkTables(chunkTables.Count - 1).OffsetEnd + 1 <> volumeInfo.ChunkCount Then

                ' The tables cover fewer or more chunks than the volume states; the length follows
                ' the tables, e.g. 100 entries of 32768 bytes give 3276800 bytes.
                isPartial = True
                standardChunkSize = volumeInfo.SectorsPerChunk * volumeInfo.BytesPerSector
                lastChunkSize = standardChunkSize
                lastChunkIndex = chunkTables(chunkTables.Count - 1).OffsetEnd
                dataLength = CLng(lastChunkIndex + 1) * standardChunkSize
            Else
                ' Compute the length of the data as SectorCount * Bytes per Sector
                dataLength = volumeInfo.SectorCount * volumeInfo.BytesPerSector
                standardChunkSize = volumeInfo.SectorsPerChunk * volumeInfo.BytesPerSector
                ' With 1000 sectors, 64 sectors per chunk and 512-byte sectors, 1000 mod 64 = 40
                ' sectors gives a last chunk of 20480 bytes; a remainder of 0 means the last chunk
                ' is full.
                lastChunkSize = CInt((volumeInfo.SectorCount Mod volumeInfo.SectorsPerChunk) * volumeInfo.BytesPerSector)
                If lastChunkSize = 0 Then
                    lastChunkSize = standardChunkSize
                End If
                ' Here the last index comes from the volume section, not from the tables.
                lastChunkIndex = volumeInfo.ChunkCount - 1
            End If

            ' Shared for read and write so that other open handles on the segment files don't
            ' block reading.
            segmentStream = New FileStream(firstSegmentFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            chunkStartOffset = 0
            chunkReadOffset = 0
            currentTableIndex = 0
            currentChunkIndex = 0
            ' Decodes chunk 0 so that the first Read has data to copy.
            RefreshDataChunk()

            isDisposed = False
        End Sub

        ''' <summary>
        ''' Checks the 8-byte signature and returns the segment number. Together with the skipped
        ''' byte and trailing two bytes it consumes 13 bytes, which leaves the reader at the first
        ''' section header.
        ''' </summary>
        Private Function ProcessEvfFileSignature(r As BinaryReader) As UInt16

            Dim fileSignature As Long = r.ReadInt64()       ' first 8 bytes match EVF/LVF signature
            Select Case fileSignature
                Case FileSignatureEVF
                Case FileSignatureLVF
                Case Else
                    Throw New Exception(String.Format("EvfStream: Unknown file Signature for {0}", currentSegmentFile))
            End Select

            ' The byte between the signature and the segment number is skipped unread.
            r.ReadByte()
            Dim segmentNumber As UInt16 = r.ReadUInt16() ' Segment Number read 2 bytes
            r.ReadUInt16()
            Return segmentNumber
        End Function

        ''' <summary>
        ''' Reads a 76-byte section header and leaves the reader at the first data byte: 16 name
        ''' bytes, an 8-byte next offset, an 8-byte length, then 44 skipped bytes.
        ''' </summary>
        Private Function ReadEvfSection(r As BinaryReader) As EvfSection

            Dim section As New EvfSection
            ' The reader uses BinaryReader's default UTF-8 decoding, so 16 ASCII characters
            ' consume exactly 16 bytes.
            Dim sectionName As String = New String(r.ReadChars(16))

            If Not String.IsNullOrEmpty(sectionName) Then
                section.Name = sectionName.TrimEnd(Convert.ToChar(0)).ToLowerInvariant()
            End If

            section.NextOffset = r.ReadInt64()
            section.Length = r.ReadInt64()

            ' 4 checksum bytes plus 40 padding bytes complete the 76-byte header.
            r.BaseStream.Seek(40 + 4, SeekOrigin.Current) ' Skip the checksum and the padding
            Return section

        End Function

        ''' <summary>
        ''' Reads the 4-byte entry count, skips 4 bytes and reads the 8-byte base offset, which is
        ''' added to every entry of the table.
        ''' </summary>
        Private Function ReadEvfTable(r As BinaryReader) As EVFTable

            Dim table As EVFTable
            table.OffsetCount = r.ReadInt32()

            'Move past the padding
            r.BaseStream.Seek(4, SeekOrigin.Current)

            table.TableBaseOffset = r.ReadInt64()

            Return table

        End Function

        ''' <summary>
        ''' Reads 80 bytes in order: four Int32 values, the Int64 sector count, four more Int32
        ''' values, 12 skipped bytes, two Int32 values, 4 skipped bytes and a 16-byte GUID.
        ''' IsDefault is cleared so that later volume or disk sections are ignored.
        ''' </summary>
        Private Function ReadEvfVolumeSection(r As BinaryReader, sectionType As EvfSectionType) As EVFTableVolume

            Dim evfVolume As New EVFTableVolume

            evfVolume.IsDefault = False

            evfVolume.MediaType = r.ReadInt32()
            evfVolume.ChunkCount = r.ReadInt32()
            evfVolume.SectorsPerChunk = r.ReadInt32()
            evfVolume.BytesPerSector = r.ReadInt32()
            evfVolume.SectorCount = r.ReadInt64()
            evfVolume.Cylinders = r.ReadInt32()
            evfVolume.HeadsPerCyl = r.ReadInt32()
            evfVolume.SecPerCyl = r.ReadInt32()
            evfVolume.MediaFlags = r.ReadInt32()

            ' Fields after this point sit 12 bytes further on.
            r.BaseStream.Seek(12, SeekOrigin.Current)  ' Skip The Alignment

            evfVolume.CompressionLevel = r.ReadInt32()
            evfVolume.ErrorGranularity = r.ReadInt32()

            r.BaseStream.Seek(4, SeekOrigin.Current) ' Skip The Alignment
            ' The 16 bytes go straight into Guid's byte-array constructor.
            evfVolume.GUID = New System.Guid(r.ReadBytes(16))

            If sectionType = EvfSectionType.Volume Then evfVolume.IsPhysicalDisk = False Else evfVolume.IsPhysicalDisk = True

            Return evfVolume

        End Function

        ''' <summary>
        ''' Decompresses the section data, parses it into field names and values, and copies
        ''' recognised fields from the first record of the first object. Dates are read either as
        ''' space-separated parts or as Unix seconds. The result stays marked default when nothing
        ''' could be parsed.
        ''' </summary>
        Private Function ReadEvfSectionHeader(r As BinaryReader, length As Long) As EvfAcquisitionData

            Dim acquisition As New EvfAcquisitionData
            acquisition.IsDefault = True

            ' Length counts the 76-byte header already read, so only the rest is taken, clamped to
            ' the bytes left in the file.
            Dim buf As Byte() = ZLib.Decompress(ReadBoundedBytes(r, length - 76), 10240)

            Dim fileObjectList As New EvfStreamUtils.FileObjectList
            ' A parse failure leaves the empty list, so the result stays default and a later
            ' header2 section can still fill the metadata.
            Try
                fileObjectList = EvfStreamUtils.ReadFileObjectBasedStorage(buf, False, False, ansiCodePage)
            Catch ex As Exception
                ' ignore error
            End Try

            If fileObjectList.IsEmpty Then
                Return acquisition
            End If

            ' Any empty level means there is nothing to map, and IsDefault remains True.
            If fileObjectList.FileObjects.Count = 0 OrElse
                fileObjectList.FileObjects(0).RecordFileObjects.Count = 0 OrElse
                fileObjectList.FileObjects(0).RecordFileObjects(0).Values.Count = 0 Then
                ' no headers to process
                Return acquisition
            End If

            ' From here on ProcessEvfFileHeader keeps this result and skips later header and
            ' header2 sections.
            acquisition.IsDefault = False

            ' Fields(i) names the value at Values(i) of the first record; unknown names are
            ' ignored.
            For i As Integer = 0 To fileObjectList.FileObjects(0).RecordFileObjects(0).Values.Count - 1
                Dim fieldTitle As String = fileObjectList.FileObjects(0).Fields(i)
                Select Case fieldTitle
                    Case "cnote"
                        acquisition.UniqueDescription = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "case_num"
                        acquisition.CaseNumber = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "evidence_num"
                        acquisition.EvidenceNumber = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "examiner"
                        acquisition.ExaminerName = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "notes"
                        acquisition.Notes = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "ver"
                        acquisition.AcquisitionVersion = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "os"
                        acquisition.OSVersion = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)                         ' OS Version
                    Case "date"
                        Dim dateText As String = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                        If Not String.IsNullOrEmpty(dateText) Then
                            ' A value with spaces is the six-part date text; anything else is read
                            ' as Unix seconds.
                            If dateText.Contains(" ") Then
                                acquisition.DateAcquired = CreateDateFromString(dateText)
                            Else
                                ' unix timespan
                                Dim unixDate As Long
                                Long.TryParse(fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i), unixDate)
                                ' Zero, negative or unparsable values leave DateAcquired at its
                                ' default.
                                If unixDate > 0 Then
                                    acquisition.DateAcquired = DateConverter.FromUnixSeconds(unixDate)
                                End If

                            End If
                        End If
                    Case "sdate"
                        Dim dateText As String = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                        If Not String.IsNullOrEmpty(dateText) Then
                            If dateText.Contains(" ") Then
                                acquisition.DateSystem = CreateDateFromString(dateText)
                            Else
                                ' unix timespan
                                Dim unixDate As Long
                                Long.TryParse(fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i), unixDate)
                                If unixDate > 0 Then
                                    acquisition.DateSystem = DateConverter.FromUnixSeconds(unixDate)
                                End If
                            End If
                        End If
                    Case "pwd"
                        acquisition.PasswordHash = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "md"
                        acquisition.Compression = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                End Select
            Next

            Return acquisition

        End Function

        ''' <summary>
        ''' Same mapping as ReadEvfSectionHeader with more fields (model, serial, device label,
        ''' process identifier and others); it parses with code page 1252 and different parser
        ''' flags, and reads dates only as Unix seconds.
        ''' </summary>
        Private Function ReadEvfSectionHeader2(r As BinaryReader, length As Long) As EvfAcquisitionData

            Dim acquisition As New EvfAcquisitionData
            acquisition.IsDefault = True

            ' ZLib Decompress the section, Length - 76 to account for the section header
            Dim buf As Byte() = ZLib.Decompress(ReadBoundedBytes(r, length - 76), 10240)

            Dim fileObjectList As New EvfStreamUtils.FileObjectList
            Try
                ' A parse failure leaves the empty list and therefore a default result.
                fileObjectList = EvfStreamUtils.ReadFileObjectBasedStorage(buf, True, True, 1252)
            Catch ex As Exception
                ' ignore error
            End Try

            If fileObjectList.IsEmpty Then
                Return acquisition
            End If

            If fileObjectList.FileObjects.Count = 0 OrElse
                fileObjectList.FileObjects(0).RecordFileObjects.Count = 0 OrElse
                fileObjectList.FileObjects(0).RecordFileObjects(0).Values.Count = 0 Then
                ' no headers to process
                Return acquisition
            End If

            acquisition.IsDefault = False

            For i As Integer = 0 To fileObjectList.FileObjects(0).RecordFileObjects(0).Values.Count - 1
                Dim fieldTitle As String = fileObjectList.FileObjects(0).Fields(i)
                Select Case fieldTitle
                    Case "cnote"
                        acquisition.UniqueDescription = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "case_num"
                        acquisition.CaseNumber = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "evidence_num"
                        acquisition.EvidenceNumber = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "examiner"
                        acquisition.ExaminerName = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "notes"
                        acquisition.Notes = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "model"
                        acquisition.Model = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "sernr"
                        acquisition.SerialNumber = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "devlbl"
                        acquisition.DeviceLabel = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "ver"
                        acquisition.AcquisitionVersion = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "os"
                        acquisition.OSVersion = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    ' Only Unix seconds are accepted here; text with spaces fails TryParse and
                    ' leaves the date unset.
                    Case "date"
                        Dim unixDate As Long
                        Long.TryParse(fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i), unixDate)
                        If unixDate > 0 Then
                            acquisition.DateAcquired = DateConverter.FromUnixSeconds(unixDate)
                        End If
                    Case "sdate"
                        Dim unixDate As Long
                        Long.TryParse(fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i), unixDate)
                        If unixDate > 0 Then
                            acquisition.DateSystem = DateConverter.FromUnixSeconds(unixDate)
                        End If

                    Case "pwd"
                        acquisition.PasswordHash = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "process_identifier"
                        acquisition.ProcessIdentifier = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "system_date_format"
                        acquisition.SystemDateFormat = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                    Case "unknown_dc"
                        acquisition.UnknownDc = fileObjectList.FileObjects(0).RecordFileObjects(0).Values(i)
                End Select

            Next

            Return acquisition

        End Function

        ''' <summary>
        ''' Parses six space-separated numbers (year, month, day, hour, minute, second) into a
        ''' DateTime. Empty text, the all-zero form and out-of-range parts give DateTime.MinValue.
        ''' </summary>
        Private Function CreateDateFromString(ByVal dsString As String) As DateTime

            ' split the EVF date string into single parts using a space as separator
            ' a typical EVF date string looks like '2004 9 14 17 12 32'

            If String.IsNullOrEmpty(dsString) Then
                Return DateTime.MinValue
            Else

                Dim tempDate As DateTime

                ' The all-zero form is handled before parsing because New DateTime rejects year,
                ' month or day 0.
                If String.Equals(dsString, "0 0 0 0 0 0") Then
                    tempDate = DateTime.MinValue
                Else
                    ' Separator 32 is the space character.
                    Dim tArray As String() = dsString.Split(Convert.ToChar(32)) ' 20xx x x x x x

                    ' Only ArgumentOutOfRangeException is caught; non-numeric parts or fewer than
                    ' six parts raise their exception to the caller.
                    Try
                        tempDate = New DateTime(CInt(tArray(0)), CInt(tArray(1)), CInt(tArray(2)), _
                            CInt(tArray(3)), CInt(tArray(4)), CInt(tArray(5)))
                    Catch ex As ArgumentOutOfRangeException

                        tempDate = DateTime.MinValue

                    End Try
                End If

                Return tempDate

            End If

        End Function

        ''' <summary>
        ''' The MD5 value is the first 16 bytes of the section data.
        ''' </summary>
        Private Function ReadEvfHashSection(r As BinaryReader) As Byte()
            Return r.ReadBytes(16)
        End Function

        Private Function ReadEvfDigestSection(r As BinaryReader) As Byte()
            ' The SHA1 value sits after a 16-byte value in the digest section.
            r.BaseStream.Seek(16, SeekOrigin.Current) ' skip the MD5 of the digest section
            Return r.ReadBytes(20)
        End Function

        ''' <summary>
        ''' Reads a 2-byte hash type, skips 2 bytes and stores the hash of type 7 or 8 straight into
        ''' md5Bytes or sha1Bytes, replacing any earlier value.
        ''' </summary>
        Private Sub ReadEvfXHashSection(r As BinaryReader)

            Dim hashTypeIndicator As UShort = r.ReadUInt16
            r.BaseStream.Seek(2, SeekOrigin.Current) ' padding

            Select Case hashTypeIndicator
                Case &H7 ' HashTypeMD5
                    md5Bytes = r.ReadBytes(16)
                Case &H8 ' HashTypeSHA1
                    sha1Bytes = r.ReadBytes(20)
                Case Else
                    ' Other types leave both hashes unchanged; the caller's seek to the next
                    ' section makes the unread bytes irrelevant.
                    Return
            End Select
        End Sub

        ''' <summary>
        ''' Reads up to length bytes and decodes them with ansiCodePage, dropping trailing nulls; a
        ''' decoding error gives an empty string.
        ''' </summary>
        Private Function ReadEvfXDescription(r As BinaryReader, length As Integer) As String
            Dim buf As Byte() = ReadBoundedBytes(r, length)
            Dim sectionText As String = String.Empty

            Try
                sectionText = BitConverter.ToAnsiString(buf, ansiCodePage).TrimEnd(Convert.ToChar(0))
            Catch ex As Exception
                Return String.Empty
            End Try

            ' Return the final description string
            Return sectionText

        End Function

        ''' <summary>
        ''' Skips a 48-byte preamble while keeping the size of the records that follow, parses
        ''' exactly that many bytes, and turns each record of the fifth object into an EvfTrackData
        ''' in file order. It returns Nothing when parsing yields nothing, and an empty list when
        ''' the object layout does not match.
        ''' </summary>
        Private Function ReadEvfLTreeSection(r As BinaryReader, length As Long) As List(Of EvfTrackData)

            Dim trackData As New List(Of EvfTrackData)

            ' Reserved
            r.ReadBytes(16)

            ' Byte count of the record data that follows the preamble; it bounds the SubStream
            ' below.
            Dim bHeaderSize As UInt32 = r.ReadUInt32

            ' Ignore some reserved data
            r.ReadBytes(4)

            ' Entry count
            r.ReadUInt32()

            ' padding
            r.ReadBytes(20)
            ' The SubStream limits parsing to bHeaderSize bytes from the current position, so the
            ' parser cannot run into the following sections.
            Dim fileObjectList As New EvfStreamUtils.FileObjectList
            Try
                ' Use substream to read exact bytes for file object records
                fileObjectList = EvfStreamUtils.ReadFileObjectBasedStorage( _
                    New SubStream(r.BaseStream, r.BaseStream.Position, bHeaderSize), CInt(bHeaderSize), False, True, 1252)
            Catch ex As Exception
                ' ignore error
            End Try

            ' Also reached when parsing threw, since the exception is swallowed above.
            If fileObjectList.IsEmpty Then
                Return Nothing
            End If

            ' Tag 5, type Folder subobjects
            If fileObjectList.FileObjects.Count = 5 AndAlso fileObjectList.FileObjects(4).Tag = "5" Then
                Dim index As Integer
                Dim value As String
                For i As Integer = 0 To fileObjectList.FileObjects(4).RecordFileObjects.Count - 1

                    Dim entry As New EvfTrackData

                    ' Find standard field:  Base offset
                    index = fileObjectList.FileObjects(4).Fields.FindIndex(Function(field) field = "base_offset")
                    If index >= 0 Then
                        value = fileObjectList.FileObjects(4).RecordFileObjects(i).Values(index)
                        Long.TryParse(value, entry.StorageMedia)
                    End If

                    ' Find standard field: offsets
                    index = fileObjectList.FileObjects(4).Fields.FindIndex(Function(field) field = "offsets")
                    If index >= 0 Then
                        value = fileObjectList.FileObjects(4).RecordFileObjects(i).Values(index)

                        ' "3 1A00 200" gives FileIndex 3, StartOffset 6656 and EndOffsetIndicator
                        ' 512; token counts other than 1 or 3 leave all three at 0.
                        Dim tokens As String() = value.Split(" "c)

                        If tokens.Length = 1 Then
                            entry.FileIndex = CInt(value)
                        ElseIf tokens.Length = 3 Then
                            entry.FileIndex = CInt(tokens(0))

                            ' Store the first offset which is always in hex
                            entry.StartOffset = Convert.ToInt64(tokens(1), 16)

                            ' Store the second offset which is always in hex
                            entry.EndOffsetIndicator = Convert.ToInt64(tokens(2), 16)
                        End If

                    End If

                    ' Find Standard field: Name
                    index = fileObjectList.FileObjects(4).Fields.FindIndex(Function(field) field = "name")
                    If index >= 0 Then
                        value = fileObjectList.FileObjects(4).RecordFileObjects(i).Values(index)
                        entry.Path = value
                    End If

                    ' Standard field:  No Name
                    If String.IsNullOrEmpty(entry.Path) Then
                        ' Gives unnamed entries a path part that Path.Combine can join.
                        entry.Path = "No Name"
                    End If

                    ' Number of sub entries of this entry
                    entry.SubEntryCount = fileObjectList.FileObjects(4).RecordFileObjects(i).IndexValue2.Value

                    index = fileObjectList.FileObjects(4).Fields.FindIndex(Function(field) field = "is_deleted")
                    If index >= 0 Then
                        value = fileObjectList.FileObjects(4).RecordFileObjects(i).Values(index)
                        ' Only the exact upper-case "TRUE" sets the flag.
                        If value = "TRUE" Then
                            entry.IsDeleted = True
                        End If
                    End If

                    index = fileObjectList.FileObjects(4).Fields.FindIndex(Function(field) field = "last_access_attempt")
                    If index >= 0 Then
                        value = fileObjectList.FileObjects(4).RecordFileObjects(i).Values(index)
                        If Not String.IsNullOrEmpty(value) Then
                            Dim longValue As Long
                            Long.TryParse(value, longValue)
                            ' An unparsable value still sets TypeOffset, with the value 0.
                            entry.TypeOffset = longValue
                        End If
                    End If

                    index = fileObjectList.FileObjects(4).Fields.FindIndex(Function(field) field = "type")
                    If index >= 0 Then
                        value = fileObjectList.FileObjects(4).RecordFileObjects(i).Values(index)
                        If Not String.IsNullOrEmpty(value) Then
                            Dim longValue As ULong
                            ULong.TryParse(value, longValue)
                            ' An unparsable value still sets TypeFlags, with the value 0.
                            entry.TypeFlags = longValue
                        End If
                    End If

                    trackData.Add(entry)
                Next

            End If

            Return trackData

        End Function

        ''' <summary>
        ''' For each entry with a TypeOffset, finds the first entry whose StartOffset equals it and
        ''' adds the first entry's index to that entry's ChildIndexes.
        ''' </summary>
        Private Sub ReadEvfLTreeSectionAddDataToTree()
            Dim index As Integer

            If trackEntries Is Nothing OrElse trackEntries.Count = 0 Then
                Return
            End If

            For i As Integer = 0 To trackEntries.Count - 1
                Dim track As EvfTrackData = trackEntries(i)

                If track.TypeOffset.HasValue Then

                    ' store the offset to search for
                    Dim searchOffset As Long
                    searchOffset = trackEntries(i).TypeOffset.Value

                    ' Find the index of an exact match by offset
                    index = trackEntries.FindIndex(Function(entry) entry.StartOffset = searchOffset)
                    If index >= 0 Then

                        Dim parent As EvfTrackData = trackEntries(index)

                        ' The list indexer returns a copy of the structure, so the changed copy is
                        ' written back below; without that step a newly created ChildIndexes list
                        ' would be lost.
                        If parent.ChildIndexes Is Nothing Then
                            parent.ChildIndexes = New List(Of Integer)
                        End If

                        ' Add child
                        parent.ChildIndexes.Add(i)

                        ' update tree
                        trackEntries(index) = parent
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Treats entry 0 as the root and hands its SubEntryCount direct children to the helper one
        ''' subtree at a time, sharing childIndex so that each call resumes where the previous one
        ''' stopped.
        ''' </summary>
        Private Sub ReadEvfLTreeSectionAddDataToParent()

            If trackEntries Is Nothing OrElse trackEntries.Count = 0 Then
                Return
            End If

            ' Files
            Dim index As Integer = 0
            ' Records are in depth-first order, so the root's first child is always record 1.
            Dim childIndex As Integer = index + 1

            ' Root
            For i As Integer = 0 To trackEntries(index).SubEntryCount - 1
                If childIndex >= trackEntries.Count Then
                    Exit For
                End If
                ' Example: root with 2 sub entries, record 1 a folder with 2, records 2 and 3
                ' files, record 4 a file. The first call sets record 1's parent to 0 and records 2
                ' and 3 to 1; the second call sets record 4 to 0.
                ReadEvfLTreeSectionAddDataToParent(index, childIndex)
            Next

        End Sub

        ''' <summary>
        ''' Assigns parents to one subtree in depth-first order, using a stack of (parent, children
        ''' still owed) pairs instead of recursion. childIndex is ByRef so that the caller continues
        ''' after the last record consumed.
        ''' </summary>
        Private Sub ReadEvfLTreeSectionAddDataToParent(parentIndex As Integer, ByRef childIndex As Integer)

            ' Each pending item holds a parent index and the number of its sub entries still to assign
            Dim pending As New Stack(Of KeyValuePair(Of Integer, Integer))
            ' A count of 1 means this call places exactly one direct child of parentIndex together
            ' with its descendants.
            pending.Push(New KeyValuePair(Of Integer, Integer)(parentIndex, 1))

            ' Walk over the sub entries in depth-first order
            While pending.Count > 0 AndAlso childIndex < trackEntries.Count
                Dim item As KeyValuePair(Of Integer, Integer) = pending.Pop()
                ' The parent keeps its remaining count under any children pushed below, so a
                ' folder's descendants are all placed before its next sibling.
                If item.Value > 1 Then
                    pending.Push(New KeyValuePair(Of Integer, Integer)(item.Key, item.Value - 1))
                End If

                Dim track As EvfTrackData = trackEntries(childIndex)
                track.ParentIndex = item.Key
                trackEntries(childIndex) = track
                Dim currentIndex As Integer = childIndex
                childIndex = childIndex + 1

                If track.SubEntryCount > 0 Then
                    ' An entry with sub entries becomes the parent of the records that follow it
                    ' next.
                    pending.Push(New KeyValuePair(Of Integer, Integer)(currentIndex, track.SubEntryCount))
                End If
            End While
        End Sub

        ''' <summary>
        ''' Reads count bytes but never more than remain in the stream or fit in an Integer; e.g.
        ''' count 5000 with 3000 bytes left returns 3000 bytes. A negative count throws
        ''' InvalidDataException.
        ''' </summary>
        Private Shared Function ReadBoundedBytes(r As BinaryReader, count As Long) As Byte()
            If count < 0 Then
                Throw New InvalidDataException("Invalid section length")
            End If

            Dim remaining As Long = Math.Max(0L, r.BaseStream.Length - r.BaseStream.Position)
            Return r.ReadBytes(CInt(Math.Min(count, Math.Min(remaining, CLng(Integer.MaxValue)))))
        End Function

        ' This private routine is called when the read method encounters a new chunk
        Private Sub RefreshDataChunk()

            ' Decodes chunk currentChunkIndex from segmentStream using two adjacent offset entries
            ' of table currentTableIndex. The BinaryReader made here is left open, because
            ' disposing it would also close segmentStream, which later chunks still need.
            Dim storedLength As Long

            chunkBuffer = Nothing ' Reset any other uses

            ' The Index to the start of the offset
            Dim start As Long = (currentChunkIndex - chunkTables(currentTableIndex).OffsetStart) * 4 + chunkTables(currentTableIndex).SectionStart
            ' The reader used to read the chunk
            Dim chunkReader As New BinaryReader(segmentStream)
            ' Seek to the start index offset
            chunkReader.BaseStream.Seek(start, SeekOrigin.Begin)

            ' Get the start and end of this chunk
            Dim thisChunkOffset As Integer = chunkReader.ReadInt32
            ' The following entry gives this chunk's end; for a table's last chunk SectionEnd is
            ' used instead of it.
            Dim nextChunkOffset As Integer = chunkReader.ReadInt32

            ' The top bit of an entry flags a compressed chunk.
            Dim isCompressed As Boolean = (thisChunkOffset >> 31) <> 0

            ' Masking with Integer.MaxValue clears the flag bit before the table's base offset is
            ' added.
            Dim sectionStart As Long = (thisChunkOffset And Integer.MaxValue) + chunkTables(currentTableIndex).BaseOffset
            Dim sectionNextStart As Long = (nextChunkOffset And Integer.MaxValue) + chunkTables(currentTableIndex).BaseOffset

            ' Get chunk length. Only an uncompressed chunk has a checksum after it; a compressed
            ' chunk ends with its zlib stream's own.
            If currentChunkIndex <> chunkTables(currentTableIndex).OffsetEnd Then
                ' Uncompressed entries 256 and 33028 give 33028 - 256 - 4 = 32768 bytes;
                ' compressed entries with low bits 256 and 1536 give 1280 bytes.
                storedLength = sectionNextStart - sectionStart - If(isCompressed, 0, 4) ' Don't count checksum
            Else
                ' Last chunk length is measured as address remainder
                storedLength = chunkTables(currentTableIndex).SectionEnd - sectionStart - If(isCompressed, 0, 4)
            End If

            ' Set the stream read start position
            chunkReader.BaseStream.Seek(sectionStart, SeekOrigin.Begin)

            ' Read the chunk into the DataBuffer
            Dim dataBuffer As Byte() = ReadBoundedBytes(chunkReader, storedLength)

            Select Case isCompressed
                Case False
                    ' Data is uncompressed
                    chunkBuffer = dataBuffer
                Case True
                    ' Data is compressed
                    If storedLength = standardChunkSize Then
                        ' A chunk flagged compressed whose stored size already equals a full chunk
                        ' is taken as is, without decompression.
                        chunkBuffer = dataBuffer
                        Return
                    End If

                    If currentChunkIndex <> lastChunkIndex Then
                        ' Every chunk except the last decompresses to standardChunkSize.
                        chunkBuffer = ZLib.Decompress(dataBuffer, standardChunkSize)
                        Return
                    End If

                    If storedLength = lastChunkSize Then
                        chunkBuffer = dataBuffer
                        Return
                    End If

                    ' The last chunk decompresses to lastChunkSize, unless its stored size already
                    ' matched that size above.
                    chunkBuffer = ZLib.Decompress(dataBuffer, lastChunkSize)

            End Select

        End Sub

        ''' <summary>
        ''' Returns True for an empty array as well, so a zero-length hash reads as no hash.
        ''' </summary>
        Private Function IsAllZeros(data As Byte()) As Boolean
            Dim result As Boolean = True

            For i As Integer = 0 To data.Length - 1
                If data(i) <> 0 Then
                    result = False
                    Exit For
                End If

            Next

            Return result

        End Function

        ''' <summary>
        ''' Closes the open segment file when called from Dispose; no other reader stays open after
        ''' loading.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not isDisposed Then
                If disposing Then
                    If segmentStream IsNot Nothing Then
                        segmentStream.Dispose()
                    End If

                End If

            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' ProcessEvfFileSignature compares the first eight bytes of each segment, read as a
        ''' little-endian Int64, with these two values, and any other value stops the load with an
        ''' exception.
        ''' </summary>
        Public Const FileSignatureEVF As Long = 71787170167674437
        Public Const FileSignatureLVF As Long = 71787170167674444

    End Class

End Namespace
