Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Namespace SourceUtils
''' <summary>
''' Read-only, seekable Stream over a chain of segment files. The constructor walks the link records
''' of every segment, collecting metadata and the block ranges of each sector table. Reads then
''' decode one block at a time into _blockData, so at most one block is held in memory and one
''' segment file is open. Write and SetLength do nothing.
''' </summary>
Public Class Ex01Stream
 Inherits Stream


 ' "EVF2" followed by CR, LF, &H81 and &H00
 Public Const FileSignatureEVF2 As Int64 = 36321323789997637L
 ' "LEF2" followed by CR, LF, &H81 and &H00
 Public Const FileSignatureLEF2 As Int64 = 36321323789993292L

 ''' <summary>
 ''' One link record is 64 bytes (4+4+8+8+4+4+16+12+4, read in that order by ReadLinkRecord). The
 ''' constant is used to reach the last record of a segment, to step back one slot over empty
 ''' records, and to cap how many records one file can hold.
 ''' </summary>
 Public Const LinkRecordSize As Int32 = 64


 ' GENERAL STREAM PROPERTIES
 Private _segmentStream As Stream                                  ' the actual acquisition file stream
 ''' <summary>
 ''' Ranges are appended in the order sector tables are met, and each starts one past the previous
 ''' LastBlock. This gives a continuous block numbering across all segments that Read, Seek and
 ''' ReadBlock search to find the owning file and table.
 ''' </summary>
 Private _blockDataOffsets As List(Of SegmentBlockRange)           ' the file offsets of the raw data blocks within each segment
 Private _segmentFilePath As String = String.Empty                 ' the path of the segment file
 ''' <summary>
 ''' Also used in error messages, so that they name the segment being parsed rather than the one the
 ''' caller passed in.
 ''' </summary>
 Private _currentSegmentFilePath As String = String.Empty          ' the path of the segment file being parsed
 Private _length As Int64 = 0                                      ' the length of the raw data
 ''' <summary>
 ''' Holds the stream offset where the current block begins, or the sum of finished reads. Position
 ''' is always _position plus _blockPosition.
 ''' </summary>
 Private _position As Int64 = 0                                    ' the stream position of the current block
 Private _blockPosition As Int32 = 0                               ' the position within the current block
 Private _blockNumber As Int64 = 0                                 ' the current block number
 ''' <summary>
 ''' Must always point at a range whose FilePath is the file _segmentStream has open, because
 ''' ReadCurrentBlock seeks within _segmentStream using that range's TableOffset.
 ''' </summary>
 Private _blockDataOffsetIndex As Int32 = 0                        ' the index in blockDataOffsets containing the current block
 ''' <summary>
 ''' Decoded contents of block _blockNumber. Read copies from it straight away, so it has to be
 ''' loaded before the first Read.
 ''' </summary>
 Private _blockData() As Byte = Nothing                            ' the current block data
 Private _blockSize As Int32 = 0                                   ' the size of a full data block
 ''' <summary>
 ''' For a full image this can be smaller than _blockSize when the total sector count is not a
 ''' multiple of the sectors per block.
 ''' </summary>
 Private _lastBlockSize As Int32 = 0                               ' the size of the last data block
 Private _lastBlockNumber As Int64 = 0                             ' the number of the last block
 Private _isPartial As Boolean = False                             ' flag indicating whether or not this is a partial evidence file
 Private _disposed As Boolean                                      ' flag indicating whether or not the object has been disposed

 ''' <summary>
 ''' Taken only from the header of segment 1. Headers of later segments are read but not kept.
 ''' </summary>
 Private _compressionMethod As UInt16

 Private _setIdentifier() As Byte

 ''' <summary>
 ''' Both are structures. The constructor marks them empty so that ReadSegmentFiles keeps only the
 ''' first device and case record it meets.
 ''' </summary>
 Private _deviceInfo As DeviceInformation = Nothing
 Private _caseData As CaseInformation = Nothing
 Private _md5Hash() As Byte
 Private _sha1Hash() As Byte
 Private _fileEntries As List(Of FileEntry) = Nothing


 ' GENERAL STREAM PROPERTIES
 Public Sub New(ByVal segmentFilePath As String)

  ' Both checks run before any parsing, so a bad path fails here and not partway through the
  ' segment walk.
  If String.IsNullOrEmpty(segmentFilePath) Then Throw New ArgumentException("Null or invalid segment file path.", segmentFilePath)
  If Not File.Exists(segmentFilePath) Then Throw New FileNotFoundException("The segment file does not exist: " & segmentFilePath)

  _segmentFilePath = segmentFilePath
  ' Needs to happen before ReadSegmentFiles. That method parses a device or case record only while
  ' IsEmpty is True, and later duplicates are then skipped.
  _deviceInfo.IsEmpty = True
  _caseData.IsEmpty = True

  ' When this returns, every range, all metadata and the stream geometry are set, and block 0 is
  ' already decoded.
  Call ReadSegmentFiles()

 End Sub ' New


 Public Overrides ReadOnly Property CanRead As Boolean
  Get
   Return (True)
  End Get
 End Property
 Public Overrides ReadOnly Property CanSeek As Boolean
  Get
   Return (True)
  End Get
 End Property
 Public Overrides ReadOnly Property CanWrite As Boolean
  Get
   Return (False)
  End Get
 End Property
 Public Overrides Sub Flush()
 End Sub


 Public Overrides ReadOnly Property Length As Int64
  Get
   Return (_length)
  End Get
 End Property
 Public Overrides Property Position As Int64
  Get
   ' _position marks the start of the current block and _blockPosition the offset inside it. For
   ' example, with 32768-byte blocks, block 2 at offset 100 gives 65636.
   Return (_position + _blockPosition)
  End Get
  Set(ByVal value As Int64)
   Call Me.Seek(value, SeekOrigin.Begin)
  End Set
 End Property


 Public ReadOnly Property BlockSize As Int64
  Get
   Return (_blockSize)
  End Get
 End Property
 Public ReadOnly Property BlockCount As Int64
  Get
   ' Counts blocks from the last recorded range, so it depends on at least one sector table having
   ' been found.
   Return (Convert.ToInt64(_blockDataOffsets(_blockDataOffsets.Count - 1).LastBlock + 1))
  End Get
 End Property


 Public ReadOnly Property Guid As String
  Get
   ' BitConverter.ToString gives hyphen-separated hex pairs, so bytes 01 and AB become "01-AB".
   If _setIdentifier IsNot Nothing Then Return (BitConverter.ToString(_setIdentifier))
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property SerialNumber As String
  Get
   Return (_deviceInfo.SerialNumber)
  End Get
 End Property
 Public ReadOnly Property Model As String
  Get
   Return (_deviceInfo.Model)
  End Get
 End Property
 Public ReadOnly Property TotalSectors As Int64
  Get
   Return (_deviceInfo.TotalSectors)
  End Get
 End Property
 Public ReadOnly Property HPASectors As Int64
  Get
   Return (_deviceInfo.HPASectors)
  End Get
 End Property
 Public ReadOnly Property DCOSectors As Int64
  Get
   Return (_deviceInfo.DCOSectors)
  End Get
 End Property
 Public ReadOnly Property RamSectors As Int32
  Get
   Return (_deviceInfo.RamSectors)
  End Get
 End Property
 Public ReadOnly Property LogSector As Int32
  Get
   Return (_deviceInfo.LogSector)
  End Get
 End Property
 Public ReadOnly Property ProcessId As Int32
  Get
   Return (_deviceInfo.ProcessId)
  End Get
 End Property
 Public ReadOnly Property DriveType As DeviceInfoDriveType
  Get
   Return (_deviceInfo.DriveType)
  End Get
 End Property
 Public ReadOnly Property Label As String
  Get
   Return (_deviceInfo.Label)
  End Get
 End Property
 Public ReadOnly Property IsPhysicalDisk As Boolean
  Get
   Return (_deviceInfo.IsPhysicalDisk)
  End Get
 End Property
 Public ReadOnly Property BytesPerSector As Int32
  Get
   Return (_deviceInfo.BytesPerSector)
  End Get
 End Property


 Public ReadOnly Property CaseNumber As String
  Get
   ' Each case text property trims surrounding whitespace and turns a missing value into
   ' String.Empty, so callers never receive Nothing.
   If Not String.IsNullOrEmpty(_caseData.CaseNumber) Then Return (_caseData.CaseNumber.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property EvidenceNumber As String
  Get
   If Not String.IsNullOrEmpty(_caseData.EvidenceNumber) Then Return (_caseData.EvidenceNumber.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property Name As String
  Get
   If Not String.IsNullOrEmpty(_caseData.Name) Then Return (_caseData.Name.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property Examiner As String
  Get
   If Not String.IsNullOrEmpty(_caseData.Examiner) Then Return (_caseData.Examiner.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property Notes As String
  Get
   If Not String.IsNullOrEmpty(_caseData.Notes) Then Return (_caseData.Notes.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property AppVersion As String
  Get
   If Not String.IsNullOrEmpty(_caseData.AppVersion) Then Return (_caseData.AppVersion.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property OSVersion As String
  Get
   If Not String.IsNullOrEmpty(_caseData.OSVersion) Then Return (_caseData.OSVersion.Trim)
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property TargetTime As Date
  Get
   Return (_caseData.TargetTime)
  End Get
 End Property
 Public ReadOnly Property ActualTime As Date
  Get
   Return (_caseData.ActualTime)
  End Get
 End Property
 Public ReadOnly Property TotalBlocks As Int64
  Get
   Return (_caseData.TotalBlocks)
  End Get
 End Property
 Public ReadOnly Property Compression As Int32
  Get
   Return (_caseData.Compression)
  End Get
 End Property
 Public ReadOnly Property IsCompressed As Boolean
  Get
   ' Any nonzero value parsed from the case record counts as compressed, not just one particular
   ' method.
   If _caseData.Compression = 0 Then Return (False)
   Return (True)
  End Get
 End Property
 Public ReadOnly Property SectorsPerBlock As Int32
  Get
   Return (_caseData.SectorsPerBlock)
  End Get
 End Property
 Public ReadOnly Property Granularity As Int32
  Get
   Return (_caseData.Granularity)
  End Get
 End Property
 Public ReadOnly Property WriteBlocker As CaseDataWriteBlocker
  Get
   Return (_caseData.WriteBlocker)
  End Get
 End Property


 Public ReadOnly Property MD5Hash As String
  Get
   ' Same formatting as Guid. This is the stored digest as read from the segment; nothing here
   ' computes or checks it.
   If _md5Hash IsNot Nothing Then Return (BitConverter.ToString(_md5Hash))
   Return (String.Empty)
  End Get
 End Property
 Public ReadOnly Property SHA1Hash As String
  Get
   If _sha1Hash IsNot Nothing Then Return (BitConverter.ToString(_sha1Hash))
   Return (String.Empty)
  End Get
 End Property

 Public ReadOnly Property IsPartialAcquisition As Boolean
  Get
   Return (_isPartial)
  End Get
 End Property


 Public ReadOnly Property IsLogicalEvidence As Boolean
  Get
   ' Follows the single-character drive type "L" parsed in ReadDeviceInformation. That same value
   ' also picks the geometry branch in ReadSegmentFiles.
   If _deviceInfo.DriveType = DeviceInfoDriveType.LogicalEvidence Then Return (True)
   Return (False)
  End Get
 End Property


 ''' <summary>
 ''' Copies from the decoded current block. When a block is used up, it moves to the next block
 ''' number and switches segment files if the next range lives in another file. It then decodes that
 ''' block and carries on until count bytes are served or the last block is reached.
 ''' </summary>
 Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Int32, ByVal count As Int32) As Int32
  Dim remaining As Int32
  Dim currentCount As Int32
  Dim blockOffset As Int32
  Dim blockSize As Int32
  Dim bufferOffset As Int32 = offset
  currentCount = count
  Dim readBytes As Int32 = 0

  Dim firstRead As Boolean = True

  If buffer Is Nothing Then Throw New ArgumentNullException
  ' The buffer bounds are checked before the sign of offset and count, so a negative offset that
  ' still keeps the sum within the buffer falls through to the range check.
  If (offset + count) > buffer.Length Then Throw New ArgumentException
  If offset < 0 Or count < 0 Then Throw New ArgumentOutOfRangeException


  ' Returns 0 at or past Length, which is how callers detect the end of the stream.
  If count = 0 OrElse _position + _blockPosition >= _length Then Return (0)


  ' Only the first block is entered partway through. After that, blockOffset is reset to 0 so each
  ' later block is copied from its start.
  blockOffset = _blockPosition
  Do
   ' Determine how much data to serve.
   remaining = _blockData.Length

   If _blockNumber = _lastBlockNumber Then
    ' This is the last block. It is potentially a partial block.
    blockSize = _lastBlockSize
   Else
    ' This is not the last block. It is necessarily a full block.
    blockSize = _blockSize
   End If

   ' The first copy is limited to what is left in the current block. Example: with a 32768-byte
   ' block and _blockPosition 100, at most 32668 bytes come from it. Later iterations start from
   ' the full _blockData.Length.
   If firstRead AndAlso remaining > (blockSize - blockOffset) Then remaining = (blockSize - blockOffset)

   If remaining > currentCount Then remaining = currentCount
   Array.Copy(_blockData, blockOffset, buffer, bufferOffset, remaining)
   readBytes += remaining

   ' Prepare the next iteration.
   bufferOffset += remaining
   ' A partial copy only moves _blockPosition forward. Finishing a block folds the offset into
   ' _position and resets _blockPosition, so Position stays _position + _blockPosition either way.
   If (blockOffset + remaining) < blockSize Then
    _blockPosition += remaining
   Else
    _position += blockOffset + remaining
    _blockPosition = 0
   End If
   currentCount -= remaining
   ' And binds tighter than OrElse here. The loop stops when the request ends inside a block, or
   ' at the last block. When a request ends exactly on a block boundary, it goes on to decode the
   ' next block and then exits through Loop Until, so that block is already loaded.
   If currentCount = 0 And _blockPosition > 0 OrElse _blockNumber = _lastBlockNumber Then Exit Do  ' skip normal block retrieval when no data remains to be read or currently at the last block position

   ' After the first pass, every block is read from offset 0.
   If firstRead Then
    blockOffset = 0
    firstRead = False
   End If
   ' Moving to the next block number happens before the range check, so the range test below sees
   ' the block about to be loaded.
   _blockNumber += 1
   _blockData = Nothing ' Clear block data contents, the memory will be garbage collected on next collect call.

   ' Check if we are still looking at the same segment file.
   If _blockNumber < _blockDataOffsets(_blockDataOffsetIndex).FirstBlock OrElse _blockNumber > _blockDataOffsets(_blockDataOffsetIndex).LastBlock Then
    ' The current segment file cannot serve the next block.
    _blockDataOffsetIndex += 1
    ' Check if the segment file has changed. Changes are less likely
    ' to happen than repeated reads. Therefore extensive path string
    ' comparisons should be avoided.
    If _blockDataOffsets(_blockDataOffsetIndex - 1).FilePath <> _blockDataOffsets(_blockDataOffsetIndex).FilePath Then
     ' The old segment handle is released before the next file is opened, so only one segment file
     ' stays open. ReadCurrentBlock reads whatever _segmentStream refers to.
     _segmentStream.Dispose()
     _segmentStream = Nothing
     _segmentStream = New FileStream(_blockDataOffsets(_blockDataOffsetIndex).FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End If
   End If

   ' Decodes the new _blockNumber using the current range index and segment stream, which were
   ' both updated just above.
   Call ReadCurrentBlock()
  Loop Until (currentCount = 0)
  ' This can be less than count when the last block is reached first.
  Return (readBytes)
 End Function
 ''' <summary>
 ''' Turns the target offset into a block number and an offset inside that block. It reloads a block
 ''' only when the target block differs from the current one, and it returns the resulting Position.
 ''' Example: with 32768-byte blocks, offset 100000 gives block 3 at offset 1696.
 ''' </summary>
 Public Overrides Function Seek(ByVal offset As Int64, ByVal origin As SeekOrigin) As Int64
  Dim requestedPosition As Int64
  Dim requestedBlockNumber As Int64
  Dim requestedBlockOffset As Int32

  Select Case origin
   Case SeekOrigin.Begin
    requestedPosition = offset
   Case SeekOrigin.Current
    requestedPosition = _position + _blockPosition + offset
   Case SeekOrigin.End
    ' For End, offset is added to Length, so a negative offset moves back from the end.
    requestedPosition = _length + offset
  End Select

  ' Only negative targets are rejected. Targets past the end are accepted and handled below.
  If requestedPosition < 0 Then Throw New IOException("An attempt was made to move the position before the beginning of the stream.")

  requestedBlockNumber = CType(requestedPosition \ _blockSize, Int32)
  requestedBlockOffset = CType(requestedPosition Mod _blockSize, Int32)

  ' A target at or beyond Length is clamped to the last block, and the extra whole blocks are
  ' added to the offset. Example: last block 9, 32768-byte blocks, target 360448 (block 11)
  ' becomes block 9 with offset 65536. The reported Position stays 360448.
  If requestedPosition >= _length Then
   requestedBlockOffset += CType(requestedBlockNumber - _lastBlockNumber, Int32) * _blockSize
   requestedBlockNumber = _lastBlockNumber
  End If

  ' Same block: no decode is needed, only the two position fields are rebuilt.
  If requestedBlockNumber = _blockNumber Then
   Dim tempPosition As Int64 = _blockNumber * _blockSize
   If _position <> tempPosition Then _position = tempPosition
   _blockPosition = requestedBlockOffset
  Else
   ' Ranges are searched one by one from the start. If no range holds the block, nothing changes
   ' and the old position is returned.
   For rangeIndex As Int32 = 0 To _blockDataOffsets.Count - 1
    If requestedBlockNumber >= _blockDataOffsets(rangeIndex).FirstBlock AndAlso requestedBlockNumber <= _blockDataOffsets(rangeIndex).LastBlock Then
     ' The current segment file might be able to serve the next block.
     ' Check if the segment file has changed. Changes are less likely
     ' to happen than repeated reads. Therefore extensive path string
     ' comparisons should be avoided.
     If rangeIndex <> _blockDataOffsetIndex AndAlso _blockDataOffsets(rangeIndex).FilePath <> _blockDataOffsets(_blockDataOffsetIndex).FilePath Then
      ' The file is reopened only when the owning range is in a different file. Several ranges can
      ' share one segment file.
      _segmentStream.Dispose()
      _segmentStream = Nothing
      _segmentStream = New FileStream(_blockDataOffsets(rangeIndex).FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
     End If
     _blockDataOffsetIndex = rangeIndex
     _blockNumber = requestedBlockNumber
     Call ReadCurrentBlock()
     ' Position is rebuilt after the decode so that it matches the block now loaded.
     _position = _blockNumber * _blockSize
     _blockPosition = requestedBlockOffset
     Exit For
    End If
   Next rangeIndex
  End If
  ' Reports the position actually reached, which is the current one when no range matched.
  Return (_position + _blockPosition)

 End Function

 ''' <summary>
 ''' Length is fixed by the segment metadata, and CanWrite reports False.
 ''' </summary>
 Public Overrides Sub SetLength(ByVal value As Int64)
  ' Is a noop.
 End Sub
 Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Int32, ByVal count As Int32)
  ' Is a noop.
 End Sub


 ''' <summary>
 ''' Returns the whole decoded block and leaves Position at that block's end. The result is the
 ''' array the stream itself holds in _blockData. A block number that no range contains returns the
 ''' current block unchanged.
 ''' </summary>
 Public Function ReadBlock(ByVal blockNumber As Int32) As Byte()

  If blockNumber = _blockNumber Then
   Dim lastSize As Int32
   ' The last block can be shorter than _blockSize for a full image, so its own size sets the end
   ' position.
   If _blockNumber = _lastBlockNumber Then
    lastSize = _lastBlockSize
   Else
    lastSize = _blockSize
   End If
   _position = _blockNumber * _blockSize
   _blockPosition = lastSize
   Return (_blockData)
  Else
   ' Uses the same range search and segment switch as Seek, then decodes the block.
   For rangeIndex As Int32 = 0 To _blockDataOffsets.Count - 1
    If blockNumber >= _blockDataOffsets(rangeIndex).FirstBlock AndAlso blockNumber <= _blockDataOffsets(rangeIndex).LastBlock Then
     ' The current segment file might be able to serve the next block.
     ' Check if the segment file has changed. Changes are less likely
     ' to happen than repeated reads. Therefore extensive path string
     ' comparisons should be avoided.
     If rangeIndex <> _blockDataOffsetIndex AndAlso _blockDataOffsets(rangeIndex).FilePath <> _blockDataOffsets(_blockDataOffsetIndex).FilePath Then
      _segmentStream.Dispose()
      _segmentStream = Nothing
      _segmentStream = New FileStream(_blockDataOffsets(rangeIndex).FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
     End If
     _blockDataOffsetIndex = rangeIndex
     _blockNumber = blockNumber
     Call ReadCurrentBlock()
     Dim finalBlockSize As Int32
     If _blockNumber = _lastBlockNumber Then
      finalBlockSize = _lastBlockSize
     Else
      finalBlockSize = _blockSize
     End If
     ' Both fields are set after ReadCurrentBlock, so the end position matches the block just
     ' decoded.
     _position = _blockNumber * _blockSize
     _blockPosition = finalBlockSize
     Exit For
    End If
   Next rangeIndex
   Return (_blockData)
  End If

 End Function


 ' LEF2 (Logical Evidence File) SUPPORT

 Public Function GetLEF2FileIndex(ByVal offset As Int64) As List(Of Int32)
  Dim results As List(Of Int32)

  ' Returns the indexes of all file entries whose stored bytes cover the raw stream offset. The
  ' result is Nothing when there are no entries or no matches, never an empty list.
  If _fileEntries Is Nothing OrElse _fileEntries.Count = 0 Then Return (Nothing)

  results = New List(Of Int32)
  For itemIndex As Int32 = 0 To _fileEntries.Count - 1
   ' Entries without extents, such as folders, are never matched.
   If _fileEntries(itemIndex).ExtentCount <> 0 Then
    If offset >= _fileEntries(itemIndex).ExtentOffset AndAlso offset < _fileEntries(itemIndex).ExtentOffset + _fileEntries(itemIndex).ExtentSize Then
     ' Add it if the offset is (physically) within the boundaries of the file entry.
     results.Add(itemIndex)
    Else
     ' When flag bit &H4000000 is set, an entry whose own extent misses the offset can still match
     ' through its duplicate data range. That range starts at DuplicateDataOffset and spans Size
     ' bytes.
     If Not (_fileEntries(itemIndex).Flags Is Nothing) AndAlso (_fileEntries(itemIndex).Flags.Value And &H4000000UL) <> 0UL Then
      If offset >= _fileEntries(itemIndex).DuplicateDataOffset AndAlso offset < _fileEntries(itemIndex).DuplicateDataOffset + _fileEntries(itemIndex).Size Then
       results.Add(itemIndex)
      End If
     End If
    End If
   End If
  Next itemIndex
  If results.Count > 0 Then
   Return (results)
  Else
   Return (Nothing)
  End If

 End Function
 ''' <summary>
 ''' Builds a relative path by following ParentIndex up to the root and joining the names from the
 ''' top down. Example: names b.txt, docs, root are collected child first, reversed, and combined as
 ''' root\docs\b.txt.
 ''' </summary>
 Public Function GetLEF2FilePath(ByVal index As Int32) As String
  Dim tempItem As FileEntry
  Dim tempStringList As List(Of String)

  ' Returns Nothing when there are no entries, but String.Empty for an index out of range.
  If _fileEntries Is Nothing OrElse _fileEntries.Count = 0 Then Return (Nothing)

  If index < 0 OrElse index > _fileEntries.Count - 1 Then Return (String.Empty)

  tempItem = _fileEntries(index)
  tempStringList = New List(Of String)
  tempStringList.Add(tempItem.Name)
  ' Depends on LinkParentEntries having set ParentIndex. Entry 0 has no parent and ends the walk.
  Do Until tempItem.ParentIndex Is Nothing
   tempItem = _fileEntries(tempItem.ParentIndex.Value)
   tempStringList.Add(tempItem.Name)
  Loop
  tempStringList.Reverse()

  Return (Path.Combine(tempStringList.ToArray()))

 End Function
 ''' <summary>
 ''' Turns a raw stream offset into an offset inside the file's own data. The duplicate data origin
 ''' is used when the entry has one. Example: ExtentOffset 4096 and offset 5000 give 904. Returns -1
 ''' when there are no entries or the index is out of range.
 ''' </summary>
 Public Function GetLEF2FileOffset(ByVal index As Int32, ByVal offset As Int64) As Int64
  Dim tempOffset As Int64

  If _fileEntries Is Nothing OrElse _fileEntries.Count = 0 Then Return (-1)

  If index < 0 OrElse index > _fileEntries.Count - 1 Then Return (-1)

  If _fileEntries(index).DuplicateDataOffset Is Nothing Then
   tempOffset = offset - _fileEntries(index).ExtentOffset
  Else
   tempOffset = offset - _fileEntries(index).DuplicateDataOffset.Value
  End If

  Return (tempOffset)

 End Function
 Public Function IsLEF2FileDeleted(ByVal index As Int32) As Boolean

  If _fileEntries Is Nothing OrElse _fileEntries.Count = 0 Then Return (False)
  If index < 0 OrElse index > _fileEntries.Count - 1 Then Return (False)
  ' True only when flags are present and bit &H80 is set. Missing flags, a bad index or no entries
  ' all give False.
  If Not (_fileEntries(index).Flags Is Nothing OrElse (_fileEntries(index).Flags.Value And &H80UL) = 0UL) Then Return (True)
  Return (False)

 End Function


 ' GENERAL SUPPORT
 Public Shared Function GetEVF2Extension(ByVal segmentNumber As Int32, ByVal imageType As ImageType) As String
  ' Builds the extension of segment n. From 1 to 99 it is the type code, "x" and two digits, so 7
  ' gives ".Ex07" or ".Lx07". From 100 it is three letters counted from n-100. Each band of 676
  ' moves the first character up one code from 120, and the second and third characters run from A
  ' to Z. Numbers outside 1 to 6859 give String.Empty.
  Dim extension As String = String.Empty
  Dim offset As Int32 = 120
  Dim typeCode As String = "E"
  Dim firstChar As String = "x"
  Dim secondChar As String = "A"
  Dim thirdChar As String = "X"
  If imageType = ImageType.LogicalEvidence Then typeCode = "L"
  Select Case segmentNumber
   Case 1 To 99
    extension = "." & typeCode & firstChar & segmentNumber.ToString("D2")
   ' n=100 gives ".ExAA", and n=127 gives (27\26)=1 and (27 Mod 26)=1, so ".ExBB".
   Case 100 To 775
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 100) \ 26) + 65)
    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   ' From here the second character counts from the start of the band, so n=776 gives first
   ' character 121, second 'A' and third (676 Mod 26)=0, or 'A'.
   Case 776 To 1451
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 776) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 1452 To 2127
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 1452) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 2128 To 2803
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 2128) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 2804 To 3479
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 2804) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 3480 To 4155
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 3480) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 4156 To 4831
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 4156) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 4832 To 5507
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 4832) \ 26) + 65)
    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 5508 To 6183
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 5508) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
   Case 6184 To 6859
    firstChar = Convert.ToChar(((segmentNumber - 100) \ 676) + offset)
    secondChar = Convert.ToChar(((segmentNumber - 6184) \ 26) + 65)

    thirdChar = Convert.ToChar(((segmentNumber - 100) Mod 26) + 65)
    extension = "." & typeCode & firstChar & secondChar & thirdChar
  End Select
  Return (extension)

 End Function


 ' SEGMENT FILE PARSING
 Private Sub ReadSegmentFiles()
  ' Parses every segment of the set by following link records backward from the end of each file.
  ' The first record met in a segment decides what happens at the end of its chain: NextRecord
  ' opens the segment numbered one higher, while Done or IncrementData stops the walk. Stream
  ' geometry is then worked out from the collected metadata, and block 0 is loaded.
  Dim reader As BinaryReader
  Dim record As LinkRecord = Nothing
  Dim recordOffset As Int64
  Dim firstTag As Int32
  Dim segmentImageType As ImageType
  Dim segmentNumber As UInt32
  Dim fileHeader As FileHeader
  Dim extension As String
  Dim sectorTable As SectorTableHeader
  Dim baseName As String
  Dim segmentDirectory As String
  Dim blockRange As SegmentBlockRange = Nothing
  Dim recordCount As Int64
  ' Full paths are compared without regard to case. A segment name reached twice ends the walk
  ' with an exception instead of looping.
  Dim visitedSegments As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

  segmentImageType = ImageType.Unknown
  _currentSegmentFilePath = _segmentFilePath
  baseName = Path.GetFileNameWithoutExtension(_currentSegmentFilePath)
  segmentDirectory = Path.GetDirectoryName(_currentSegmentFilePath)
  ' The lowercased extension of the starting file is checked against two fixed values. Any other
  ' extension leaves the image type Unknown, and that type is passed into GetEVF2Extension for the
  ' following segments.
  extension = Path.GetExtension(_currentSegmentFilePath).ToLowerInvariant()
  Select Case extension
   Case z.ik(1784672515)
    segmentImageType = ImageType.ImageFile
   Case z.ik(1784672535)
    segmentImageType = ImageType.LogicalEvidence
  End Select

  segmentNumber = 0
  recordOffset = 0
  firstTag = -1
  _blockDataOffsets = New List(Of SegmentBlockRange)
  recordCount = 0
  ' The starting file is marked as visited up front, so a chain that leads back to it is also
  ' caught.
  visitedSegments.Add(Path.GetFullPath(_currentSegmentFilePath))
  reader = New BinaryReader(New FileStream(_currentSegmentFilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
  Do
   ' A recordOffset of 0 means a segment was just opened. Its header is validated, and the walk
   ' starts at the final 64-byte link record.
   If recordOffset = 0 Then
    fileHeader = ReadFileHeader(reader)
    segmentNumber = fileHeader.SegmentNumber
    ' Compression method and set identifier are kept only from segment 1.
    If segmentNumber = 1 Then
     _compressionMethod = fileHeader.CompressionMethod
     _setIdentifier = fileHeader.SetIdentifier
    End If
    reader.BaseStream.Seek(-LinkRecordSize, SeekOrigin.End)
    ' Reset for each segment, so each file's first record decides how that file's chain ends.
    firstTag = -1
   ElseIf recordOffset <> record.Next Then
    reader.BaseStream.Seek(CLng(record.Next), SeekOrigin.Begin)
   End If

   recordOffset = reader.BaseStream.Position
   record = ReadLinkRecord(reader)
   recordCount += 1
   ' A chain cannot hold more records than the file has 64-byte slots. Example: a 6400-byte file
   ' allows at most 100 records, and one more is treated as a loop.
   If recordCount > reader.BaseStream.Length \ LinkRecordSize Then
    Throw New InvalidDataException("The link records of the segment file form a loop: " & _currentSegmentFilePath)
   End If
   If firstTag = -1 Then
    firstTag = CInt(record.Tag)
    ' The first record of a segment must be one of the three tags that say how its chain ends. Any
    ' other tag means the file cannot be walked.
    If firstTag <> LinkTag.NextRecord AndAlso firstTag <> LinkTag.IncrementData AndAlso firstTag <> LinkTag.Done Then
     Throw New Exception(String.Format(z.ik(1784672539), record.Tag))
    End If
   End If

   Select Case CInt(record.Tag)
    Case LinkTag.DeviceInformation
     If _deviceInfo.IsEmpty Then
      ' A record's payload sits right before the record itself. Example: a record at 10000 with
      ' DataSize 512 has its payload at 9488.
      reader.BaseStream.Seek(Convert.ToInt64(recordOffset - record.DataSize), SeekOrigin.Begin)
      _deviceInfo = ReadDeviceInformation(reader, record)
     End If
    Case LinkTag.CaseData
     If _caseData.IsEmpty Then
      reader.BaseStream.Seek(Convert.ToInt64(recordOffset - record.DataSize), SeekOrigin.Begin)
      _caseData = ReadCaseData(reader, record)
     End If
    Case LinkTag.SectorTable
     ' After the table header the reader sits on the first 16-byte entry, so TableOffset is where
     ' ReadCurrentBlock starts indexing.
     reader.BaseStream.Seek(Convert.ToInt64(recordOffset - record.DataSize), SeekOrigin.Begin)
     sectorTable = ReadSectorTableHeader(reader)
     blockRange = Nothing
     blockRange.TableOffset = CULng(reader.BaseStream.Position)
     blockRange.FilePath = _currentSegmentFilePath
     ' Block numbers continue across tables. Example: a first table of 1000 entries covers 0 to
     ' 999, and a following table of 500 covers 1000 to 1499.
     Select Case _blockDataOffsets.Count
      Case 0
       blockRange.FirstBlock = 0
       blockRange.LastBlock = sectorTable.EntryCount - 1UL
      Case Else
       blockRange.FirstBlock = _blockDataOffsets(_blockDataOffsets.Count - 1).LastBlock + 1UL
       blockRange.LastBlock = _blockDataOffsets(_blockDataOffsets.Count - 1).LastBlock + sectorTable.EntryCount
     End Select
     _blockDataOffsets.Add(blockRange)
    Case LinkTag.MD5Data
     reader.BaseStream.Seek(Convert.ToInt64(recordOffset - record.DataSize), SeekOrigin.Begin)
     _md5Hash = ReadMD5Hash(reader)
    Case LinkTag.SHA1Data
     reader.BaseStream.Seek(Convert.ToInt64(recordOffset - record.DataSize), SeekOrigin.Begin)
     _sha1Hash = ReadSHA1Hash(reader)
    Case LinkTag.LEF2Type32
     reader.BaseStream.Seek(Convert.ToInt64(recordOffset - record.DataSize), SeekOrigin.Begin)
     ' The entries are linked right after loading. Duplicates come first, then parents, and both
     ' update _fileEntries in place.
     _fileEntries = ReadFileEntries(reader, record)
     Call LinkDuplicateEntries()
     Call LinkParentEntries()
    Case 0
     ' An all-zero record is stepped over by pointing Next one 64-byte slot earlier. Example: a
     ' record at 6400 continues at 6336. This only happens when a slot exists before it.
     If record.RecordSize = 0 AndAlso record.DataSize = 0 AndAlso recordOffset >= LinkRecordSize Then
      record.Next = CULng(recordOffset - LinkRecordSize)
     End If
    ' These tags are recognized but their payloads are not read.
    Case LinkTag.SectorData, LinkTag.ErrorTable, LinkTag.SessionTable, LinkTag.IncrementData, LinkTag.RestartData,
         LinkTag.EncryptionKeys, LinkTag.MemoryExtentsTable, LinkTag.NextRecord, LinkTag.FinalInfo, LinkTag.Done,
         LinkTag.AnalyticalData, LinkTag.LEF2Type33, LinkTag.LEF2Type34, LinkTag.LEF2Type35
     ' Not used.
    Case Else
     ' Any tag not listed above stops parsing with an exception.
     Throw New Exception(String.Format(z.ik(1784672731), record.Tag))
   End Select

   ' At the end of the chain of a segment that opened with NextRecord, the next file name is built
   ' from the same base name and directory. Example: base "disk" after segment 1 of an image file
   ' gives disk.Ex02.
   If record.Next = 0 AndAlso firstTag = LinkTag.NextRecord Then
    reader.Close()
    recordOffset = 0
    recordCount = 0
    _currentSegmentFilePath = Path.Combine(segmentDirectory, baseName & GetEVF2Extension(CInt(segmentNumber) + 1, segmentImageType))
    ' HashSet.Add returns False when a full path is already present, which means the chain leads
    ' back to a segment already read.
    If Not visitedSegments.Add(Path.GetFullPath(_currentSegmentFilePath)) Then
     Throw New InvalidDataException("The segment file is referenced more than once: " & _currentSegmentFilePath)
    End If
    Try
     reader = New BinaryReader(New FileStream(_currentSegmentFilePath, FileMode.Open, FileAccess.Read, FileShare.Read))
    Catch notFound As FileNotFoundException
     Throw New FileNotFoundException(notFound.Message)
    End Try
   End If
   ' The walk ends only at the end of a chain in a segment whose first record was Done or
   ' IncrementData.
   If record.Next = 0 AndAlso (firstTag = LinkTag.Done OrElse firstTag = LinkTag.IncrementData) Then Exit Do
  Loop

  reader.Close()
  ' Logical evidence and partial images take their length from the blocks actually present, and
  ' every block counts as full size. Example: last block 99 with 32768-byte blocks gives a length
  ' of 3276800.
  If _deviceInfo.DriveType = DeviceInfoDriveType.LogicalEvidence Then
   _blockSize = _caseData.SectorsPerBlock * _deviceInfo.BytesPerSector
   _lastBlockSize = _blockSize
   _lastBlockNumber = CLng(_blockDataOffsets(_blockDataOffsets.Count - 1).LastBlock)
   _length = (_lastBlockNumber + 1) * _blockSize
  ElseIf _blockDataOffsets.Count > 0 AndAlso _blockDataOffsets(_blockDataOffsets.Count - 1).LastBlock + 1 <> _caseData.TotalBlocks Then
   _isPartial = True
   _blockSize = _caseData.SectorsPerBlock * _deviceInfo.BytesPerSector
   _lastBlockSize = _blockSize
   _lastBlockNumber = CLng(_blockDataOffsets(_blockDataOffsets.Count - 1).LastBlock)
   _length = (_lastBlockNumber + 1) * _blockSize
  Else
   ' For a complete image the length comes from the sector count, and the last block holds the
   ' leftover sectors. Example: 1000 sectors of 512 bytes with 64 per block gives 32768-byte
   ' blocks and a 40*512=20480-byte last block. With 1024 sectors the leftover is 0, so the last
   ' block is full.
   _length = _deviceInfo.TotalSectors * _deviceInfo.BytesPerSector
   _blockSize = _caseData.SectorsPerBlock * _deviceInfo.BytesPerSector
   _lastBlockSize = CInt((_deviceInfo.TotalSectors Mod _caseData.SectorsPerBlock) * _deviceInfo.BytesPerSector)
   If _lastBlockSize = 0 Then _lastBlockSize = _blockSize
   _lastBlockNumber = _caseData.TotalBlocks - 1
  End If

  ' The starting segment is opened for block reads, shared for reading and writing. Range index 0
  ' refers to it.
  _segmentStream = New FileStream(_segmentFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
  _position = 0
  _blockPosition = 0
  _blockDataOffsetIndex = 0
  _blockNumber = 0
  ' Block 0 is decoded so that Read can copy from _blockData on its first call.
  Call ReadCurrentBlock()
  _disposed = False

 End Sub
 ''' <summary>
 ''' Reads a 32-byte header (8+1+1+2+4+16 bytes). It accepts only the two signature constants, major
 ''' version 2 and compression method 1, and throws otherwise.
 ''' </summary>
 Private Function ReadFileHeader(ByVal reader As BinaryReader) As FileHeader
  Dim header As FileHeader = Nothing

  header.Signature = reader.ReadUInt64()
  If header.Signature <> FileSignatureEVF2 AndAlso header.Signature <> FileSignatureLEF2 Then
   Throw New Exception(String.Format(z.ik(1784672659), _currentSegmentFilePath))
  End If
  header.MajorVersion = reader.ReadByte()
  header.MinorVersion = reader.ReadByte()
  If header.MajorVersion <> 2 Then Throw New Exception(String.Format(z.ik(1784672659), _currentSegmentFilePath))
  header.CompressionMethod = reader.ReadUInt16()
  If header.CompressionMethod <> 1 Then Throw New Exception(String.Format(z.ik(1784672659), _currentSegmentFilePath))
  header.SegmentNumber = reader.ReadUInt32()
  header.SetIdentifier = reader.ReadBytes(16)
  Return (header)

 End Function
 ''' <summary>
 ''' Consumes exactly LinkRecordSize bytes in field order. A record with the encrypted flag set
 ''' stops parsing with an exception.
 ''' </summary>
 Private Function ReadLinkRecord(ByVal reader As BinaryReader) As LinkRecord
  Dim record As LinkRecord = Nothing

  record.Tag = reader.ReadUInt32()
  record.Flags = reader.ReadUInt32()
  If (record.Flags And LinkRecordFlagBits.ENCRYPTED) <> 0 Then Throw New Exception(String.Format(z.ik(1784647232), _currentSegmentFilePath))
  record.Next = reader.ReadUInt64()
  record.DataSize = reader.ReadUInt64()
  record.RecordSize = reader.ReadUInt32()
  record.PadSize = reader.ReadUInt32()
  record.MD5Hash = New Byte(15) {}
  For byteIndex As Int32 = 0 To 15
   record.MD5Hash(byteIndex) = reader.ReadByte()
  Next byteIndex
  record.ReservedNull = New UInt32(2) {}
  For valueIndex As Int32 = 0 To 2
   record.ReservedNull(valueIndex) = reader.ReadUInt32()
  Next valueIndex
  record.Adler32 = reader.ReadUInt32()
  Return (record)

 End Function
 ''' <summary>
 ''' The payload is read, clamped to the end of the file, then ZLib-decompressed with 10240 passed
 ''' as the size argument. It is parsed as object storage using code page 1252, and only the first
 ''' object's first record is used. Parse exceptions are swallowed. In that case, or when nothing
 ''' usable is found, the result keeps IsEmpty True.
 ''' </summary>
 Private Function ReadDeviceInformation(ByVal reader As BinaryReader, ByVal record As LinkRecord) As DeviceInformation
  Dim fieldIndex As Int32
  Dim fieldName As String
  Dim fieldValue As String
  Dim info As DeviceInformation = Nothing

  info.IsEmpty = True
  Dim data() As Byte = Global.RENLAVO.Utilities.Compression.ZLib.Decompress(ReadAvailableBytes(reader, CInt(record.DataSize)), 10240)
  Dim objects As EvfStreamUtils.FileObjectList = Nothing
  Try
   objects = EvfStreamUtils.ReadFileObjectBasedStorage(data, True, True, 1252)
  Catch ex As Exception
  End Try

  If objects.IsEmpty Then Return (info)
  If objects.FileObjects.Count = 0 OrElse objects.FileObjects(0).RecordFileObjects.Count = 0 OrElse objects.FileObjects(0).RecordFileObjects(0).Values.Count = 0 Then Return (info)

  info.IsEmpty = False
  ' Values line up with Fields by position. Field names that match no case are ignored.
  For fieldIndex = 0 To objects.FileObjects(0).RecordFileObjects(0).Values.Count - 1
   fieldName = objects.FileObjects(0).Fields(fieldIndex)
   Select Case fieldName
    Case z.ik(1784672391)
     info.SerialNumber = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784672508)
     info.Model = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647280)
     ' TryParse leaves 0 on failure, and only positive counts are stored. Zero, negative and
     ' unparsable text all leave the field at its default.
     Dim sectorCount As Int64
     Int64.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), sectorCount)
     If sectorCount > 0 Then info.TotalSectors = sectorCount
    Case z.ik(1784647291)
     Dim hpaSectorCount As Int64
     Int64.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), hpaSectorCount)
     If hpaSectorCount > 0 Then info.HPASectors = hpaSectorCount
    Case z.ik(1784672400)
     Dim dcoSectorCount As Int64
     Int64.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), dcoSectorCount)
     If dcoSectorCount > 0 Then info.DCOSectors = dcoSectorCount
    Case z.ik(1784647170)
     Dim ramSectorCount As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), ramSectorCount)
     If ramSectorCount > 0 Then info.RamSectors = ramSectorCount
    Case z.ik(1784672946)
     Dim logSectorValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), logSectorValue)
     If logSectorValue > 0 Then info.LogSector = logSectorValue
    Case z.ik(1784672398)
     Dim processIdValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), processIdValue)
     If processIdValue > 0 Then info.ProcessId = processIdValue
    Case z.ik(1784647189)
     fieldValue = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
     Select Case fieldValue
      Case z.ik(1784668196)
       info.DriveType = DeviceInfoDriveType.Removable
      Case z.ik(1784665976)
       info.DriveType = DeviceInfoDriveType.Fixed
      Case z.ik(1784665952)
       info.DriveType = DeviceInfoDriveType.CDROM
      Case z.ik(1784665936)
       info.DriveType = DeviceInfoDriveType.RAMDisk
      Case z.ik(1784673108)
       info.DriveType = DeviceInfoDriveType.Palm
      ' This one-character value switches both IsLogicalEvidence and the geometry branch in
      ' ReadSegmentFiles. Unlisted values leave DriveType Unknown.
      Case "L"
       info.DriveType = DeviceInfoDriveType.LogicalEvidence
      Case z.ik(1784672500)
       info.DriveType = DeviceInfoDriveType.Memory
      Case z.ik(1784668523)
       info.DriveType = DeviceInfoDriveType.Detachable
     End Select
    Case z.ik(1784647196)
     info.Label = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647207)
     ' Only the exact value "X" counts as true.
     If objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex) = "X" Then
      info.IsPhysicalDisk = True
     Else
      info.IsPhysicalDisk = False
     End If
    Case z.ik(1784647214)
     Dim bytesPerSectorValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), bytesPerSectorValue)
     If bytesPerSectorValue > 0 Then info.BytesPerSector = bytesPerSectorValue
   End Select
  Next fieldIndex
  Return (info)

 End Function
 ''' <summary>
 ''' Same decode and parse path as ReadDeviceInformation, filling the case fields instead. A parse
 ''' failure or empty record comes back with IsEmpty True, and the ReadSegmentFiles check then lets
 ''' a later case record be tried.
 ''' </summary>
 Private Function ReadCaseData(ByVal reader As BinaryReader, ByVal record As LinkRecord) As CaseInformation
  Dim fieldIndex As Int32
  Dim fieldName As String
  Dim caseData As CaseInformation = Nothing

  caseData.IsEmpty = True
  Dim data() As Byte = Global.RENLAVO.Utilities.Compression.ZLib.Decompress(ReadAvailableBytes(reader, CInt(record.DataSize)), 10240)
  Dim objects As EvfStreamUtils.FileObjectList = Nothing
  Try
   objects = EvfStreamUtils.ReadFileObjectBasedStorage(data, True, True, 1252)
  Catch ex As Exception
  End Try

  If objects.IsEmpty Then Return (caseData)
  If objects.FileObjects.Count = 0 OrElse objects.FileObjects(0).RecordFileObjects.Count = 0 OrElse objects.FileObjects(0).RecordFileObjects(0).Values.Count = 0 Then Return (caseData)

  caseData.IsEmpty = False
  For fieldIndex = 0 To objects.FileObjects(0).RecordFileObjects(0).Values.Count - 1
   fieldName = objects.FileObjects(0).Fields(fieldIndex)
   Select Case fieldName
    Case z.ik(1784647217)
     caseData.CaseNumber = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647224)
     caseData.EvidenceNumber = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647363)
     caseData.Name = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647370)
     caseData.Examiner = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647389)
     caseData.Notes = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784672474)
     caseData.AppVersion = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647396)
     caseData.OSVersion = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
    Case z.ik(1784647407)
     Dim targetSeconds As Int64
     Int64.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), targetSeconds)
     ' Only positive second counts are converted with DateConverter.FromUnixSeconds. Anything else
     ' leaves the default Date.
     If targetSeconds > 0 Then caseData.TargetTime = DateConverter.FromUnixSeconds(targetSeconds)
    Case z.ik(1784647414)
     Dim actualSeconds As Int64
     Int64.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), actualSeconds)
     If actualSeconds > 0 Then caseData.ActualTime = DateConverter.FromUnixSeconds(actualSeconds)
    Case z.ik(1784647417)
     Dim totalBlockCount As Int64
     Int64.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), totalBlockCount)
     ' This count is what ReadSegmentFiles compares with the recorded ranges to decide whether the
     ' image is partial.
     If totalBlockCount > 0 Then caseData.TotalBlocks = totalBlockCount
    Case z.ik(1784647296)
     Dim compressionValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), compressionValue)
     If compressionValue > 0 Then caseData.Compression = compressionValue
    Case z.ik(1784647307)
     Dim sectorsPerBlockValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), sectorsPerBlockValue)
     If sectorsPerBlockValue > 0 Then caseData.SectorsPerBlock = sectorsPerBlockValue
    Case z.ik(1784647314)
     Dim granularityValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), granularityValue)
     If granularityValue > 0 Then caseData.Granularity = granularityValue
    Case z.ik(1784647333)
     Dim writeBlockerValue As Int32
     Int32.TryParse(objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex), writeBlockerValue)
     ' Only 1 and 2 are mapped. Other positive values leave WriteBlocker at Unknown.
     If writeBlockerValue > 0 Then
      Select Case writeBlockerValue
       Case 1
        caseData.WriteBlocker = CaseDataWriteBlocker.FastBloc
       Case 2
        caseData.WriteBlocker = CaseDataWriteBlocker.Tableau
      End Select
     End If
    Case z.ik(1784647340)
     ' This field is printed to the console and not kept.
     Dim fieldText As String = objects.FileObjects(0).RecordFileObjects(0).Values(fieldIndex)
     Console.WriteLine(String.Format(z.ik(1784647351), fieldText))
   End Select
  Next fieldIndex
  Return (caseData)

 End Function
 ''' <summary>
 ''' Parses the file entry table from the raw payload without decompressing it. The window is
 ''' DataSize - PadSize - 4 bytes from the current position, so DataSize 4096 with PadSize 12 gives
 ''' 4080 bytes. Entries come only from the fifth of exactly five objects with the expected tag.
 ''' Otherwise the list is empty, and it is Nothing when parsing yields nothing.
 ''' </summary>
 Private Function ReadFileEntries(ByVal reader As BinaryReader, ByVal record As LinkRecord) As List(Of FileEntry)
  Dim fieldIndex As Int32
  Dim fieldValue As String
  Dim entryIndex As Int32
  Dim parts() As String
  Dim entries As New List(Of FileEntry)

  Dim objects As EvfStreamUtils.FileObjectList = Nothing
  Try
   objects = EvfStreamUtils.ReadFileObjectBasedStorage(New SubStream(reader.BaseStream, reader.BaseStream.Position, CInt(record.DataSize - record.PadSize) - 4), CInt(record.DataSize - record.PadSize) - 4, True, True, 1252)
  Catch ex As Exception
  End Try

  If objects.IsEmpty Then Return (Nothing)

  If objects.FileObjects.Count = 5 AndAlso objects.FileObjects(4).Tag = z.ik(1784672447) Then
   For entryIndex = 0 To objects.FileObjects(4).RecordFileObjects.Count - 1
    Dim entry As FileEntry = Nothing

    ' Each field is looked up by name for every entry. A missing field leaves that member at its
    ' default.
    fieldIndex = objects.FileObjects(4).Fields.FindIndex(Function(field) field = z.ik(1784672946))
    If fieldIndex >= 0 Then
     fieldValue = objects.FileObjects(4).RecordFileObjects(entryIndex).Values(fieldIndex)
     Int64.TryParse(fieldValue, entry.Size)
    End If

    fieldIndex = objects.FileObjects(4).Fields.FindIndex(Function(field) field = z.ik(1784673093))
    If fieldIndex >= 0 Then
     fieldValue = objects.FileObjects(4).RecordFileObjects(entryIndex).Values(fieldIndex)
     ' Holds either a bare extent count or "count offset size" with offset and size in hex.
     ' Example: "1 1a00 200" gives count 1, offset 6656 and size 512.
     parts = fieldValue.Split(" "c)
     If parts.Length = 1 Then
      entry.ExtentCount = CInt(fieldValue)
     ElseIf parts.Length = 3 Then
      entry.ExtentCount = CInt(parts(0))
      entry.ExtentOffset = Convert.ToInt64(parts(1), 16)
      entry.ExtentSize = Convert.ToInt64(parts(2), 16)
     End If
    End If

    fieldIndex = objects.FileObjects(4).Fields.FindIndex(Function(field) field = z.ik(1784673100))
    If fieldIndex >= 0 Then
     fieldValue = objects.FileObjects(4).RecordFileObjects(entryIndex).Values(fieldIndex)
     entry.Name = fieldValue
    End If

    ' The child count comes from the record's second index value. LinkParentEntries relies on it
    ' to rebuild the tree.
    entry.ChildCount = objects.FileObjects(4).RecordFileObjects(entryIndex).IndexValue2.Value

    fieldIndex = objects.FileObjects(4).Fields.FindIndex(Function(field) field = z.ik(1784673108))
    If fieldIndex >= 0 Then
     fieldValue = objects.FileObjects(4).RecordFileObjects(entryIndex).Values(fieldIndex)
     If fieldValue = "X" Then entry.IsFlagged = True
    End If

    fieldIndex = objects.FileObjects(4).Fields.FindIndex(Function(field) field = z.ik(1784673116))
    If fieldIndex >= 0 Then
     fieldValue = objects.FileObjects(4).RecordFileObjects(entryIndex).Values(fieldIndex)
     ' Any non-empty text gives DuplicateDataOffset a value. Text that does not parse stores 0.
     If Not String.IsNullOrEmpty(fieldValue) Then
      Dim parsedOffset As Int64
      Int64.TryParse(fieldValue, parsedOffset)
      entry.DuplicateDataOffset = parsedOffset
     End If
    End If

    fieldIndex = objects.FileObjects(4).Fields.FindIndex(Function(field) field = z.ik(1784673127))
    If fieldIndex >= 0 Then
     fieldValue = objects.FileObjects(4).RecordFileObjects(entryIndex).Values(fieldIndex)
     If Not String.IsNullOrEmpty(fieldValue) Then
      Dim parsedFlags As UInt64
      ' As with the duplicate offset, non-empty text that does not parse stores flags 0, which
      ' still counts as present.
      UInt64.TryParse(fieldValue, parsedFlags)
      entry.Flags = parsedFlags
     End If
    End If

    ' Entries keep record order, and that order is what LinkParentEntries treats as a pre-order
    ' tree.
    entries.Add(entry)
   Next entryIndex
  End If
  Return (entries)

 End Function
 Private Sub LinkDuplicateEntries()
  Dim entryIndex As Int32

  ' For each entry with a duplicate offset, the first entry whose ExtentOffset equals it gets that
  ' entry's index added to its DuplicateIndexes. FindIndex returns the first match only.
  If _fileEntries IsNot Nothing AndAlso _fileEntries.Count <> 0 Then
   Dim targetIndex As Int32
   Dim target As FileEntry
   For entryIndex = 0 To _fileEntries.Count - 1
    If _fileEntries(entryIndex).DuplicateDataOffset.HasValue Then
     Dim duplicateOffset As Int64 = _fileEntries(entryIndex).DuplicateDataOffset.Value
     targetIndex = _fileEntries.FindIndex(Function(item) item.ExtentOffset = duplicateOffset)
     If targetIndex >= 0 Then
      target = _fileEntries(targetIndex)
      If target.DuplicateIndexes Is Nothing Then target.DuplicateIndexes = New List(Of Int32)
      target.DuplicateIndexes.Add(entryIndex)
      ' FileEntry is a structure, so the list indexer returns a copy, and the change must be
      ' written back to keep a newly created list.
      _fileEntries(targetIndex) = target
     End If
    End If
   Next entryIndex
  End If

 End Sub
 Private Sub LinkParentEntries()

  ' Entry 0 is the root. Its children and their subtrees follow in pre-order, and each
  ' LinkChildEntries call consumes one whole subtree. Example: root with 2 children, entry 1 with
  ' 1 child, entries 2 and 3 with none. The first call links 1 to 0 and 2 to 1, the second links 3
  ' to 0.
  If _fileEntries IsNot Nothing AndAlso _fileEntries.Count <> 0 Then
   Dim parentIndex As Int32 = 0
   Dim nextIndex As Int32 = parentIndex + 1
   For childNumber As Int32 = 0 To _fileEntries(parentIndex).ChildCount - 1
    Call LinkChildEntries(parentIndex, nextIndex)
   Next childNumber
  End If

 End Sub
 ''' <summary>
 ''' Depth-first assignment without recursion. parents holds the open ancestors and remaining holds
 ''' how many children each still needs. nextIndex is ByRef, so the next call continues after the
 ''' last entry this one used.
 ''' </summary>
 Private Sub LinkChildEntries(ByVal parentIndex As Int32, ByRef nextIndex As Int32)
  Dim parents As New Stack(Of Int32)
  Dim remaining As New Stack(Of Int32)
  Dim child As FileEntry

  parents.Push(parentIndex)
  remaining.Push(1)
  Do While parents.Count > 0
   ' An ancestor with no children left is closed, returning to its parent's count.
   If remaining.Peek() <= 0 Then
    parents.Pop()
    remaining.Pop()
    Continue Do
   End If
   remaining.Push(remaining.Pop() - 1)
   ' Child counts that ask for more entries than were read end with an exception rather than an
   ' index error.
   If nextIndex < 0 OrElse nextIndex >= _fileEntries.Count Then
    Throw New InvalidDataException("The file entry hierarchy refers to more entries than are stored.")
   End If
   child = _fileEntries(nextIndex)
   child.ParentIndex = parents.Peek()
   _fileEntries(nextIndex) = child
   parents.Push(nextIndex)
   ' The new child becomes the open parent, with its own child count as the number still to link.
   remaining.Push(child.ChildCount)
   nextIndex += 1
  Loop

 End Sub
 Private Shared Function ReadAvailableBytes(ByVal reader As BinaryReader, ByVal count As Int64) As Byte()
  Dim available As Int64 = reader.BaseStream.Length - reader.BaseStream.Position
  ' Clamps the request to the bytes left in the stream. Example: 100 bytes left and 512 asked
  ' gives 100 bytes.
  If count > available Then count = available
  Return (reader.ReadBytes(CInt(count)))
 End Function
 Private Function ReadMD5Hash(ByVal reader As BinaryReader) As Byte()
  Return (reader.ReadBytes(16))
 End Function
 Private Function ReadSHA1Hash(ByVal reader As BinaryReader) As Byte()
  Return (reader.ReadBytes(20))
 End Function
 ''' <summary>
 ''' The table header is 32 bytes: 8+4+4+4 bytes read and 12 skipped. ReadSegmentFiles records the
 ''' position after it as the first entry's offset.
 ''' </summary>
 Private Function ReadSectorTableHeader(ByVal reader As BinaryReader) As SectorTableHeader
  Dim header As SectorTableHeader

  header.FirstChunkNumber = reader.ReadUInt64()
  header.EntryCount = reader.ReadUInt32()
  header.Padding = reader.ReadUInt32()
  header.Checksum = reader.ReadUInt32()
  reader.BaseStream.Seek(12, SeekOrigin.Current)
  Return (header)

 End Function
 ''' <summary>
 ''' Entries are 16 bytes, matching the multiplier ReadCurrentBlock uses to find one.
 ''' </summary>
 Private Function ReadSectorTableEntry(ByVal reader As BinaryReader) As SectorTableEntry
  Dim tableEntry As SectorTableEntry

  tableEntry.ChunkDataOffset = reader.ReadUInt64()
  tableEntry.ChunkDataSize = reader.ReadUInt32()
  tableEntry.ChunkDataFlags = reader.ReadUInt32()
  Return (tableEntry)

 End Function
 Private Sub ReadCurrentBlock()
  _blockData = Nothing
  Dim data() As Byte
  Dim tableEntry As SectorTableEntry
  Dim dataSize As Int64
  Dim blockReader As BinaryReader
  Dim patternOffset As Int32
  Dim blockLength As Int32

  ' Entries are fixed-size within one table. Example: FirstBlock 1000, TableOffset 5000 and block
  ' 1003 put the entry at 5000 + 3*16 = 5048.
  Dim entryPosition As Int64 = (_blockNumber - CLng(_blockDataOffsets(_blockDataOffsetIndex).FirstBlock)) * 16 + CLng(_blockDataOffsets(_blockDataOffsetIndex).TableOffset)
  blockReader = New BinaryReader(_segmentStream)
  blockReader.BaseStream.Seek(entryPosition, SeekOrigin.Begin)
  tableEntry = ReadSectorTableEntry(blockReader)

  ' With flag 4 set, the entry's 8-byte offset field is the block content itself, repeated across
  ' the block. Example: a 32768-byte block gets 4096 copies.
  If (tableEntry.ChunkDataFlags And 4UL) <> 0UL Then
   ' The block consists of a repeated 8 byte pattern.
   If _blockNumber <> _lastBlockNumber Then
    blockLength = _blockSize
   Else
    blockLength = _lastBlockSize
   End If
   data = New Byte(blockLength - 1) {}
   Dim pattern() As Byte = System.BitConverter.GetBytes(tableEntry.ChunkDataOffset)
   For patternOffset = 0 To blockLength - 1 Step 8
    Buffer.BlockCopy(pattern, 0, data, patternOffset, 8)
   Next patternOffset
   _blockData = data
   Return
  End If

  ' With flag 2 set, the stored size includes 4 trailing bytes that are left out of the read.
  If (tableEntry.ChunkDataFlags And 2UL) <> 0UL Then
   dataSize = CLng(tableEntry.ChunkDataSize) - 4
  Else
   dataSize = tableEntry.ChunkDataSize
  End If
  blockReader.BaseStream.Seek(CLng(tableEntry.ChunkDataOffset), SeekOrigin.Begin)
  data = ReadAvailableBytes(blockReader, dataSize)

  ' With flag 1 set, data whose stored length already equals the expected block size is used as
  ' is. Otherwise it is decompressed to the full block size, or to _lastBlockSize for the final
  ' block.
  If (tableEntry.ChunkDataFlags And 1UL) <> 0UL Then
   If dataSize = _blockSize Then
    _blockData = data
    Return
   End If
   If _blockNumber <> _lastBlockNumber Then
    _blockData = Global.RENLAVO.Utilities.Compression.ZLib.Decompress(data, _blockSize)
    Return
   End If
   If dataSize = _lastBlockSize Then
    _blockData = data
    Return
   End If
   _blockData = Global.RENLAVO.Utilities.Compression.ZLib.Decompress(data, _lastBlockSize)
   Return
  End If
  ' Without flag 1, the stored bytes are the block.
  _blockData = data

 End Sub


 Protected Overrides Sub Dispose(ByVal disposing As Boolean)
  If Not _disposed Then
   ' Only the segment stream held for block reads belongs to this object. Readers used during
   ' parsing are closed inside ReadSegmentFiles.
   If disposing AndAlso _segmentStream IsNot Nothing Then _segmentStream.Dispose()
  End If
  MyBase.Dispose(disposing)
 End Sub


 ' SUPPORTING TYPES
 Private Structure CaseInformation
  ''' <summary>
  ''' A default structure has False here, which is why the constructor and both readers set it to
  ''' True until real values are parsed.
  ''' </summary>
  Private _isEmpty As Boolean
  Public CaseNumber As String
  Public EvidenceNumber As String
  Public Name As String
  Public Examiner As String
  Public Notes As String
  Public AppVersion As String
  Public OSVersion As String
  Public TargetTime As Date
  Public ActualTime As Date
  Public TotalBlocks As Int64
  Public Compression As Int32
  Public SectorsPerBlock As Int32
  Public Granularity As Int32
  Public WriteBlocker As CaseDataWriteBlocker

  Public Property IsEmpty As Boolean
   Get
    Return (_isEmpty)
   End Get
   Set(ByVal value As Boolean)
    _isEmpty = value
   End Set
  End Property
 End Structure

 Private Structure DeviceInformation
  Private _isEmpty As Boolean
  Public SerialNumber As String
  Public Model As String
  Public TotalSectors As Int64
  Public HPASectors As Int64
  Public DCOSectors As Int64
  Public RamSectors As Int32
  Public LogSector As Int32
  Public ProcessId As Int32
  Public DriveType As DeviceInfoDriveType
  Public Label As String
  Public IsPhysicalDisk As Boolean
  Public BytesPerSector As Int32

  Public Property IsEmpty As Boolean
   Get
    Return (_isEmpty)
   End Get
   Set(ByVal value As Boolean)
    _isEmpty = value
   End Set
  End Property
 End Structure

 Private Structure FileEntry
  Public Size As Int64
  Public ExtentCount As Int32
  Public ExtentOffset As Int64
  Public ExtentSize As Int64
  Public Name As String
  Public ChildCount As Int32
  Public IsFlagged As Boolean
  ''' <summary>
  ''' Nullable so that a missing field can be told apart from a stored 0. GetLEF2FileIndex and
  ''' IsLEF2FileDeleted treat a missing value as no flags set.
  ''' </summary>
  Public Flags As Nullable(Of UInt64)
  Public DuplicateDataOffset As Nullable(Of Int64)
  ''' <summary>
  ''' No value on the root entry, which ends the GetLEF2FilePath walk.
  ''' </summary>
  Public ParentIndex As Nullable(Of Int32)
  ''' <summary>
  ''' Created only when another entry's DuplicateDataOffset equals this entry's ExtentOffset.
  ''' </summary>
  Public DuplicateIndexes As List(Of Int32)
 End Structure

 Private Structure SegmentBlockRange
  Public FilePath As String
  ''' <summary>
  ''' File offset of the first 16-byte entry of this range's sector table in FilePath.
  ''' </summary>
  Public TableOffset As UInt64
  ''' <summary>
  ''' FirstBlock and LastBlock are inclusive, stream-wide block numbers.
  ''' </summary>
  Public FirstBlock As UInt64
  Public LastBlock As UInt64
 End Structure

 Private Structure SectorTableEntry
  ''' <summary>
  ''' Holds the file offset of the stored data, or the 8-byte fill pattern when flag 4 is set.
  ''' </summary>
  Public ChunkDataOffset As UInt64
  Public ChunkDataSize As UInt32
  Public ChunkDataFlags As UInt32
 End Structure

 Private Structure FileHeader
  ''' <summary>
  ''' Compared against FileSignatureEVF2 and FileSignatureLEF2.
  ''' </summary>
  Public Signature As UInt64
  Public MajorVersion As Byte
  Public MinorVersion As Byte
  Public CompressionMethod As UInt16
  Public SegmentNumber As UInt32
  Public SetIdentifier() As Byte
 End Structure

 Private Structure SectorTableHeader
  Public FirstChunkNumber As UInt64
  ''' <summary>
  ''' The number of blocks this table covers, which sets the size of its range.
  ''' </summary>
  Public EntryCount As UInt32
  Public Padding As UInt32
  Public Checksum As UInt32
 End Structure

 ''' <summary>
 ''' The numeric values are the codes ReadCaseData parses from the case record.
 ''' </summary>
 Public Enum CaseDataWriteBlocker As Int32
  Unknown = 0
  FastBloc = 1
  Tableau = 2
 End Enum

 ''' <summary>
 ''' Filled from a one-character code in the device record. Unknown is left when the code matches no
 ''' case.
 ''' </summary>
 Public Enum DeviceInfoDriveType As Int32
  Unknown = 0
  Removable = 1
  Fixed = 2
  CDROM = 3
  RAMDisk = 4
  Palm = 5
  LogicalEvidence = 6
  Memory = 7
  Detachable = 8
 End Enum

 ''' <summary>
 ''' Picks the type code "E" or "L" in GetEVF2Extension. Unknown gets "E".
 ''' </summary>
 Public Enum ImageType As Int32
  Unknown = 0
  ImageFile = 1
  LogicalEvidence = 2
 End Enum

 ''' <summary>
 ''' Field order and sizes add up to the 64 bytes ReadLinkRecord reads.
 ''' </summary>
 Public Structure LinkRecord
  Public Tag As UInt32
  Public Flags As UInt32
  Public [Next] As UInt64
  Public DataSize As UInt64
  Public RecordSize As UInt32
  Public PadSize As UInt32
  Public MD5Hash() As Byte
  Public ReservedNull() As UInt32
  Public Adler32 As UInt32
 End Structure

 ''' <summary>
 ''' ReadLinkRecord rejects records with the ENCRYPTED bit set. MD5HASHED is not tested.
 ''' </summary>
 Public Enum LinkRecordFlagBits As Int32
  MD5HASHED = 1
  ENCRYPTED = 2
 End Enum

 ''' <summary>
 ''' Tags not listed here make ReadSegmentFiles throw. Zero is handled there as an empty record to
 ''' step over.
 ''' </summary>
 Public Enum LinkTag As Int32
  DeviceInformation = 1
  CaseData = 2
  SectorData = 3
  SectorTable = 4
  ErrorTable = 5
  SessionTable = 6
  IncrementData = 7
  MD5Data = 8
  SHA1Data = 9
  RestartData = 10
  EncryptionKeys = 11
  MemoryExtentsTable = 12
  NextRecord = 13
  FinalInfo = 14
  Done = 15
  AnalyticalData = 16
  LEF2Type32 = 32
  LEF2Type33 = 33
  LEF2Type34 = 34
  LEF2Type35 = 35
 End Enum


End Class
End Namespace
