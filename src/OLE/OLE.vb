Imports System.IO
Imports System.Runtime.InteropServices
Imports RENLAVO.Utilities.Extensions

#Region "OLE"
Namespace OLE

#Region "DirectoryEntry"
    ''' <summary>
    '''     Represents the directory entry format.
    ''' </summary>
    Public Class DirectoryEntry : Inherits Core
        ''' <summary>
        ''' Property set stream names begin with the character code 5. IsPropertySet tests for this
        ''' single prefix character and GetPropertySetName strips it.
        ''' </summary>
        Private ReadOnly _NamePrefix As String = Convert.ToChar(5)

#Region "Private Member Declarations"

        ''' <summary>
        ''' These defaults hold until Read runs. A value of -1 marks a missing sibling or child
        ''' entry.
        ''' </summary>
        Private _ChildID As Int32 = -1
        Private _CLSID As Guid
        Private _ColorFlag As DEColor = DEColor.Black
        Private _DateCreated, _DateModified As Date
        Private _Name() As Byte
        Private _LeftSiblingID As Int32 = -1
        Private _NameText As String = String.Empty
        Private _NameLength As Int16
        Private _RightSiblingID As Int32 = -1
        Private _SectorID As Int32 = -2
        Private _State As Int32
        Private _Type As STGType = STGType.Invalid
        Private _StreamLength As Int64

#Region "Properties"

        ''' <summary>
        '''     Retrieves the index of the child id.
        ''' </summary>
        Public ReadOnly Property ChildID() As Int32
            Get
                Return _ChildID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the unique identifier that must be set when
        '''     this object is used to provide information about a storage or the root
        '''     storage. When the object represents a stream or when the storage object
        '''     is newly created, the CLSID must be set to all zeroes.
        ''' </summary>
        Public ReadOnly Property CLSID() As Guid
            Get
                Return _CLSID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the value stating whether this node is
        '''     Red (0) or Black (1). If the node is red, then both its children nodes
        '''     are black. Every simple path from a given node to any of its descendant
        '''     leaves contains the same number of black nodes.
        ''' </summary>
        Public ReadOnly Property ColorFlag() As DEColor
            Get
                Return _ColorFlag
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the date and time of when
        '''     the structured storage object was created.
        ''' </summary>
        ''' <remarks>
        '''     Date and time of when the structured storage
        '''     object was created. Storage objects store the date and time of their
        '''     creation. Stream objects do not store this information.
        ''' </remarks>
        Public ReadOnly Property DateCreated() As Date
            Get
                Return _DateCreated
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the date and time of when the structured storage
        '''     object was last modified.      
        ''' </summary>
        ''' <remarks>
        '''     The date and time of when the structured storage
        '''     object was last modified. Storage objects store the date and time of
        '''     their last modification. Stream objects do not store this information.
        '''     It is up to the developer to decide on the semantics of the modification
        '''     time.
        ''' </remarks>
        Public ReadOnly Property DateModified() As Date
            Get
                Return _DateModified
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the value stating whether this is an instance of <see cref="PropertySet">PropertySet</see> or not.
        ''' </summary>
        ''' <remarks>Property Sets names start with <c>ASCII 5</c>.</remarks>
        Public ReadOnly Property IsPropertySet() As Boolean
            Get
                ' Name decodes the name bytes again on every call, so this test does too.
                Return Name.StartsWith(_NamePrefix, StringComparison.Ordinal)
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the index to left sibling of one side of members of a collections
        '''     that are arranged in a binary tree.
        ''' </summary>
        Public ReadOnly Property LeftSiblingID() As Int32
            Get
                Return _LeftSiblingID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the structured storage object's name.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return GetName()
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the index to right sibling of one side of members of a collections
        '''     that are arranged in a binary tree.
        ''' </summary>
        Public ReadOnly Property RightSiblingID() As Int32
            Get
                Return _RightSiblingID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the sector index of the directory entry.
        ''' </summary>
        Public ReadOnly Property SectorID() As Int32
            Get
                Return _SectorID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the structured storage object's state.
        ''' </summary>
        ''' <remarks>
        '''     It is up to the developer to determine the semantics of the state.
        '''     This could also be the property ID. In essence, the state is user-defined.
        ''' </remarks>
        Public ReadOnly Property State() As Int32
            Get
                Return _State
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the length, in bytes, of the stream contained in this object.
        ''' </summary>
        Public ReadOnly Property StreamLength() As Int64
            Get
                Return _StreamLength
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the <see cref="STGType">Storage Type</see>.
        ''' </summary>
        Public ReadOnly Property Type() As STGType
            Get
                Return _Type
            End Get
        End Property

#End Region

#End Region

#Region "Public Methods"

        ''' <summary>
        '''  Reads the content of the <see cref="DirectoryEntry">DirectoryEntry</see> from a specified stream.
        ''' </summary>
        ''' <param name="stream">A stream of data of the current <see cref="DirectoryEntry">DirectoryEntry</see>.</param>
        Public Sub Read(ByVal stream As Stream)
            ' The reader is not disposed, so the caller's stream stays open for the next entry.
            Dim _BinaryReader As New BinaryReader(stream)

            ' The fields are read in on-disk order and take 128 bytes per entry
            ' (64+2+1+1+4+4+4+16+4+8+8+4+8). Moving any read shifts every later field. The stream
            ' must already sit at the start of the entry.
            _Name = _BinaryReader.ReadBytes(64)
            ' This is the byte length of the name, including its terminating null character.
            _NameLength = _BinaryReader.ReadInt16
            _Type = _BinaryReader.ReadByte
            _ColorFlag = _BinaryReader.ReadByte
            _LeftSiblingID = _BinaryReader.ReadInt32
            _RightSiblingID = _BinaryReader.ReadInt32
            _ChildID = _BinaryReader.ReadInt32
            'If its a property, fix it
            If _Type = STGType.Property Then
                ' Entries of Property type keep no tree links, whatever the file holds.
                _LeftSiblingID = -1
                _RightSiblingID = -1
                _ChildID = -1
            End If
            _CLSID = New Guid(_BinaryReader.ReadBytes(16))
            _State = _BinaryReader.ReadInt32
            _DateCreated = DateConverter.FromFiletime(_BinaryReader.ReadInt64)
            _DateModified = DateConverter.FromFiletime(_BinaryReader.ReadInt64)
            _SectorID = _BinaryReader.ReadInt32
            _StreamLength = _BinaryReader.ReadInt64
        End Sub

        ''' <summary>
        '''     Resolves the name of the Property Set current <see cref="DirectoryEntry">DirectoryEntry</see> is currently identifying.
        ''' </summary>
        ''' <remarks>User should verify <see cref="IsPropertySet">IsPropertySet property</see> before calling this function.</remarks>
        Public Function GetPropertySetName() As String
            If IsPropertySet Then
                ' This drops only the single prefix character, e.g. prefix + "SummaryInformation"
                ' gives "SummaryInformation".
                Return Name.Substring(1)
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        '''     Retrieves the string representation of the current <see cref="DirectoryEntry">DirectoryEntry</see>.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Any type other than Stream, including root and invalid entries, is labelled STORAGE.
            Return String.Format("{0} Name: '{1}' Sector: {2}", If(Type = STGType.Stream, "STREAM", "STORAGE"), Name, SectorID)
        End Function

        ''' <summary>
        '''     Retrieves the directory entry's name as <see cref="byte">bytes</see>.
        ''' </summary>
        Public Function GetNameBytes() As Byte()
            ' This returns the internal array itself, so a caller who changes it also changes what
            ' Name decodes.
            Return _Name
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>
        '''     Retrieves the directory entry's name as <see cref="String">String</see>.
        ''' </summary>
        Private Function GetName() As String
            Try
                If Not _Name.IsNullOrEmpty Then
                    ' The byte length includes the two-byte null, so (length - 1) \ 2 gives the
                    ' character count. For example, "Root Entry" (10 chars) is stored with length
                    ' 22, and (22 - 1) \ 2 = 10. Lengths outside 4..64 are not used; the whole
                    ' buffer is decoded and trailing nulls are trimmed instead.
                    If _NameLength >= 4 AndAlso _NameLength <= 64 Then
                        Return System.Text.Encoding.Unicode.GetString(_Name).Remove((_NameLength - 1) \ 2)
                    Else
                        Return System.Text.Encoding.Unicode.GetString(_Name).TrimEnd(Chr(0))
                    End If
                Else
                    Return String.Empty
                End If
            Catch
                Return String.Empty
            End Try
        End Function

#End Region

    End Class '_DirectoryEntry

#End Region

#Region "PropertyEntry"

    ''' <summary>
    '''     Represents the Property Entry format.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Unicode)>
    Public Structure PropertyEntry

#Region "Public Member Declarations"

        ''' <summary>
        '''     Specifies the property and implies its data type.
        ''' </summary>
        Public Id As Int32

        ''' <summary>
        '''     Specifies the offset, in bytes, of the property value within the property set.
        ''' </summary>
        Public Offset As Int32


#End Region

#Region "Public Methods"

        ''' <summary>
        '''     Retrieves the string representation of the current <see cref="PropertyEntry">PropertyEntry</see>.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("ID: {0} Offset: {1}", Id, Offset)
        End Function

#End Region

    End Structure

#End Region

#Region "PropertySet"

    ''' <summary>
    '''     Represents the Property Set format.
    ''' </summary>
    Public Class PropertySet : Implements IBinaryReadable

#Region "Private Member Declarations"

        ''' <summary>
        ''' The system ANSI code page and the current culture's locale apply until the set's own
        ''' code page or locale property is read.
        ''' </summary>
        Private _CodePage As Integer = System.Text.Encoding.Default.CodePage
        Private _DisplayName As String = String.Empty
        Private _LCID As Integer = System.Globalization.CultureInfo.CurrentCulture.LCID
        Private _Length As Int32
        Private _FMTID As Guid = Guid.Empty
        Private _Offset As Int32
        Private _Properties As New SortedDictionary(Of Int32, PropertyValue)

#Region "Properties"

        ''' <summary>
        '''     Retrieves the code page of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        ''' <value>A 32-bit integer containing the set code page.</value>
        Public ReadOnly Property CodePage() As Int32
            Get
                Return _CodePage
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the display name of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        ''' <value>A String name.</value>
        Public Overloads ReadOnly Property DisplayName() As String
            Get
                ' This is recomputed from FMTID on every access, so the field only caches the last
                ' result.
                _DisplayName = TranslateName(FMTID)
                Return _DisplayName
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the globally unique identifier (GUID) of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        ''' <value>A Guid object.</value>
        Public ReadOnly Property FMTID() As Guid
            Get
                Return _FMTID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the property-specific locale to use in interpreting the property value of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        ''' <value>A 32-bit integer containing the current property value locale.</value>
        Public ReadOnly Property LCID() As Integer
            Get
                Return _LCID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the length, in bytes, of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        ''' <value>A 32-bit integer containing the length of the current <see cref="PropertySet">PropertySet</see>.</value>
        Public ReadOnly Property Length() As Int32
            Get
                Return _Length
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the offset, in bytes, of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        Public ReadOnly Property Offset() As Int32
            Get
                Return _Offset
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the collection of <see cref="PropertyValue">PropertyValues</see> in current set.
        ''' </summary>
        ''' <value>A SortedDictionary(Of Int32, PropertyValue).</value>
        Public ReadOnly Property Properties() As SortedDictionary(Of Int32, PropertyValue)
            Get
                Return _Properties
            End Get
        End Property

#End Region

#End Region

#Region "Constructors"

        ''' <summary>
        '''     Default constructor.
        ''' </summary>
        Public Sub New(ByVal fmtId As Guid, ByVal offset As Int32)
            _FMTID = fmtId
            _Offset = offset
        End Sub

#End Region

#Region "Private Methods"

        Private Sub ReadInternal(ByVal reader As BinaryReader)
            Dim _PropertyEntry As PropertyEntry
            Dim _Entries As New List(Of PropertyEntry)

            ' The set offset is absolute from the start of the stream.
            reader.BaseStream.Seek(Offset, SeekOrigin.Begin)
            _Length = reader.ReadInt32
            ' Each entry is 8 bytes (Id and Offset), so the count may not claim more entries than
            ' the bytes that remain.
            Dim _Count As Int32 = CheckCount(reader, reader.ReadInt32, 8)
            For i As Int32 = 0 To _Count - 1
                _PropertyEntry = New PropertyEntry With {.Id = reader.ReadInt32, .Offset = reader.ReadInt32}
                _Entries.Add(_PropertyEntry)
            Next

            ' All entry headers are collected before any value is read, because each value read
            ' seeks elsewhere. Values are read in header order, which decides when the code page
            ' takes effect.
            For Each _PropertyEntry In _Entries
                ' A repeated Id makes SortedDictionary.Add throw, which stops the read and keeps
                ' the values added so far.
                ReadPropertyEntry(reader, _PropertyEntry)
            Next
        End Sub

        Private Sub ReadPropertyEntry(ByVal reader As BinaryReader, ByVal propertyEntry As PropertyEntry)
            ' Value offsets are relative to the start of this property set, not to the stream.
            reader.BaseStream.Seek(Offset + propertyEntry.Offset, SeekOrigin.Begin)
            ' For a type not listed below, Data stays Nothing but the value is still stored with
            ' its type.
            Dim _PropertyValue As New PropertyValue With {.Type = reader.ReadInt32}
            Select Case _PropertyValue.Type
                Case VarType.VT_NULL ' A null property.
                    _PropertyValue.Data = Nothing

                Case VarType.VT_I1 ' A 1-byte signed integer.
                    _PropertyValue.Data = reader.ReadSByte

                Case VarType.VT_I2 ' A 16-bit signed integer.
                    _PropertyValue.Data = reader.ReadInt16

                Case VarType.VT_I4, VarType.VT_INT ' A 32-bit signed integer.
                    _PropertyValue.Data = reader.ReadInt32

                Case VarType.VT_I8 ' A 64-bit signed integer.
                    _PropertyValue.Data = reader.ReadInt64

                Case VarType.VT_R4 ' A 4-byte real number.
                    _PropertyValue.Data = reader.ReadSingle

                Case VarType.VT_R8 ' An 8-byte real number.
                    _PropertyValue.Data = reader.ReadDouble

                Case VarType.VT_BOOL ' Boolean True (-1) or False (0).
                    ' Any nonzero value is True, not only -1.
                    _PropertyValue.Data = reader.ReadInt16 <> 0

                Case VarType.VT_UI1 ' An unsigned 1-byte integer.
                    _PropertyValue.Data = reader.ReadByte

                Case VarType.VT_UI2 ' An unsigned 16-bit integer.
                    _PropertyValue.Data = reader.ReadUInt16

                Case VarType.VT_UI4, VarType.VT_UINT ' An unsigned 32-bit integer.
                    _PropertyValue.Data = reader.ReadUInt32

                Case VarType.VT_UI8 ' An unsigned 64-bit integer.
                    _PropertyValue.Data = reader.ReadUInt64

                Case VarType.VT_LPSTR ' A null-terminated string. (String Property)
                    ' The length is in bytes and includes the null. Decoding uses the code page in
                    ' effect at this point, which is the default unless the code page property
                    ' came earlier in header order.
                    Dim _Length As Int32 = CheckCount(reader, reader.ReadInt32, 1)
                    Dim _Value As String = reader.ReadAnsiString(_Length, Me.CodePage)
                    _PropertyValue.Data = _Value.TrimEnd(Chr(0))

                Case VarType.VT_LPWSTR ' A null-terminated wide string (UNICODE).
                    ' The length counts 2-byte characters, so 5 means 10 bytes are read.
                    Dim _Length As Int32 = CheckCount(reader, reader.ReadInt32, 2)
                    Dim _Value As String = reader.ReadUnicodeString(_Length * 2)
                    _PropertyValue.Data = _Value.TrimEnd(Chr(0))

                Case VarType.VT_FILETIME ' Filetime as UTC.
                    _PropertyValue.Data = DateConverter.FromFiletime(reader.ReadInt64)

                Case VarType.VT_BLOB ' A binary large object.
                    ' A length of zero or less leaves Data as Nothing. Only a positive length is
                    ' checked against the remaining bytes.
                    Dim _Length As Int32 = reader.ReadInt32
                    If _Length > 0 Then _PropertyValue.Data = reader.ReadBytes(CheckCount(reader, _Length, 1))

                Case VarType.VT_CLSID ' A class identifier
                    _PropertyValue.Data = New Guid(reader.ReadBytes(16))

                Case VarType.VtVecUnalignedLpstr ' A vector of null-terminated strings.
                    ' Each string takes at least its 4-byte length prefix, so this bound limits
                    ' the array allocation. A count of 0 gives an empty array.
                    Dim _Count As Int32 = CheckCount(reader, reader.ReadInt32, 4)

                    Dim _Values(_Count - 1) As String
                    For i As Integer = 0 To _Count - 1
                        Dim _Value As String
                        Dim _Length As Int32 = CheckCount(reader, reader.ReadInt32, 1)
                        _Value = reader.ReadAnsiString(_Length, Me.CodePage)
                        _Values(i) = _Value.TrimEnd(Chr(0))
                    Next

                    _PropertyValue.Data = _Values

                Case VarType.VtVecHeadingPair ' Name of property/value pairing.
                    Dim _Count As Int32 = CheckCount(reader, reader.ReadInt32, 4)
                    ' Heading types other than VT_I4 and VT_LPSTR leave their slot as Nothing.
                    ' Strings here keep any trailing null characters.
                    Dim objects(_Count - 1) As Object
                    Dim _HeadingType As VarType
                    For i As Integer = 0 To _Count - 1
                        _HeadingType = CType(reader.ReadInt32, VarType)
                        Select Case _HeadingType
                            Case VarType.VT_I4
                                objects(i) = reader.ReadInt32

                            Case VarType.VT_LPSTR
                                Dim _Length As Int32 = CheckCount(reader, reader.ReadInt32, 1)
                                objects(i) = reader.ReadAnsiString(_Length, Me.CodePage)
                        End Select
                    Next
                    _PropertyValue.Data = objects

            End Select

            ' Get Extended Properties: See. MSDN

            Select Case propertyEntry.Id
                ' Code Page
                Case 1
                    ' The code page and locale are consumed here and never appear in Properties. A
                    ' Nothing value converts to 0.
                    _CodePage = CType(_PropertyValue.Data, Int32)
                    Return

                    ' Locale Identifier
                Case &H80000000
                    ' &H80000000 is the Int32 literal -2147483648, which is how an Int32 Id holds
                    ' the unsigned 0x80000000.
                    _LCID = CType(_PropertyValue.Data, Int32)
                    Return
            End Select

            ' Add to dictionary normally
            _Properties.Add(propertyEntry.Id, _PropertyValue)
        End Sub

        ''' <summary>
        ''' For example, count 10 with elementSize 8 needs 80 bytes, so it fails when only 50 bytes
        ''' remain.
        ''' </summary>
        Private Shared Function CheckCount(ByVal reader As BinaryReader, ByVal count As Int32, ByVal elementSize As Int32) As Int32
            Dim _Remaining As Int64 = reader.BaseStream.Length - reader.BaseStream.Position
            ' CLng keeps large products from overflowing Int32. For example, 300000000 * 8 = 2.4
            ' billion.
            If count < 0 OrElse CLng(count) * elementSize > _Remaining Then
                Throw New InvalidPropertySetExeception(String.Format("'{0}' is not a legal count or length.", count))
            End If
            Return count
        End Function

        Private Function TranslateName(val As Guid) As String
            ' Guid.ToString gives lowercase hyphenated text, matching these literals. Any other
            ' FMTID yields "Unknown".
            Select Case val.ToString
                Case "d5cdd502-2e9c-101b-9397-08002b2cf9ae"
                    Return "Document Summary Information"
                Case "f29f85e0-4ff9-1068-ab91-08002b27b3d9"
                    Return "General Summary Information"
                Case "64440492-4c8b-11d1-8b70-080036b11a03"
                    Return "Uri"
                Case "28636aa6-953d-11d2-b5d6-00c04fd918d0"
                    Return "Additional Metadata"
                Case Else
                    Return "Unknown"
            End Select
        End Function

#End Region

#Region "Public Methods"

        ''' <summary>
        '''     Reads the content of the <see cref="PropertySet">PropertySet</see> from a <see cref="BinaryReader">BinaryReader</see>.
        ''' </summary>
        ''' <param name="reader">The binary reader instance instancing the data.</param>
        Public Sub ReadFrom(ByVal reader As System.IO.BinaryReader) Implements IBinaryReadable.ReadFrom
            ' This throws ArgumentException, not ArgumentNullException, for a missing reader.
            If reader Is Nothing Then Throw New ArgumentException("The binary reader stream is invalid. Value cannot be Nothing.")
            ReadInternal(reader)
        End Sub

        ''' <summary>
        '''     Retrieves the string representation of the current <see cref="PropertySet">PropertySet</see>.
        ''' </summary>
        ''' <returns>System.String representing the current <see cref="PropertySet">PropertySet</see>.</returns>
        Public Overrides Function ToString() As String
            ' Produces, for example, "{FMTID: <guid> Has {3} Elements." The code page and locale
            ' are not counted.
            Return String.Format("{{FMTID: {0} Has {{{1}}} Elements.", FMTID.ToString(), _Properties.Count)
        End Function

#End Region

    End Class '_PropertySet

#End Region

#Region "PropertySetStore"

    ''' <summary>
    '''     Represents the Property Set Stream format. [PropertySetStream]
    ''' </summary>
    Public Class PropertySetStore : Implements IBinaryReadable

#Region "Private Member Declarations"

        Private _CLSID As Guid = Guid.Empty
        Private _MinorVersion As Byte
        Private _MajorVersion As Byte
        Private _PropertySets As New List(Of PropertySet)
        Private _SystemIdentifier As Int16
        Private _Version As Int16

#Region "Properties"

        ''' <summary>
        '''     Retrieves the global unique identifier of the current <see cref="PropertySetStore">PropertySetStore</see>.
        ''' </summary>
        ''' <value>A Guid object.</value>
        Public ReadOnly Property CLSID() As Guid
            Get
                Return _CLSID
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the major version number of the current <see cref="PropertySetStore">PropertySetStore</see>.
        ''' </summary>
        ''' <value>A 8-bit unsigned integer value.</value>
        Public ReadOnly Property MajorVersion() As Byte
            Get
                Return _MajorVersion
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the minor version number of the current <see cref="PropertySetStore">PropertySetStore</see>.
        ''' </summary>
        ''' <value>A 8-bit unsigned integer value.</value>
        Public ReadOnly Property MinorVersion() As Byte
            Get
                Return _MinorVersion
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the collection of <see cref="PropertySet">PropertySets</see> in current stream.
        ''' </summary>
        ''' <value>A collection of <see cref="PropertySet">PropertySets</see>.</value>
        Public ReadOnly Property PropertySets() As List(Of PropertySet)
            Get
                Return _PropertySets
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the system identifier as stated by the current <see cref="PropertySetStore">PropertySetStore</see>.
        ''' </summary>
        ''' <value>A 16-bit integer denoting the system identifier.</value>
        ''' <remarks>
        '''     Refer to MSDN help for a table of defined system identifiers.
        ''' </remarks>
        Public ReadOnly Property SystemIdentifier() As Int16
            Get
                Return _SystemIdentifier
            End Get
        End Property

        ''' <summary>
        '''     Retrieves the version of the current <see cref="PropertySetStore">PropertySetStore</see>.
        ''' </summary>
        ''' <value>A 16-bit integer denoting the version.</value>
        ''' <remarks>
        '''     Currently legal values are 0 and 1.
        ''' </remarks>
        Public ReadOnly Property Version() As Int16
            Get
                Return _Version
            End Get
        End Property

#End Region

#End Region

#Region "Constructors"

        ''' <summary>
        '''     Default constructor.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        '''     Reads the content of the <see cref="PropertySetStore">PropertySetStore</see> from an array of <see cref="Byte">bytes</see>.
        ''' </summary>
        ''' <param name="buffer">An array of <see cref="Byte">Bytes</see> buffer from which to read.</param>
        Public Sub ReadFrom(ByVal buffer As Byte())
            ' Both a null and an empty buffer throw ArgumentNullException.
            If buffer.IsNullOrEmpty Then Throw New ArgumentNullException("buffer")

            ' Using disposes both the reader and the memory stream after reading.
            Using reader As New BinaryReader(buffer.ToMemoryStream)
                ReadFrom(reader)
            End Using
        End Sub

        ''' <summary>
        '''     Reads the content of the <see cref="PropertySetStore">PropertySetStore</see> from a <see cref="BinaryReader">BinaryReader</see>.
        ''' </summary>
        ''' <param name="reader">The binary reader instance instancing the data.</param>
        Public Sub ReadFrom(ByVal reader As System.IO.BinaryReader) Implements IBinaryReadable.ReadFrom
            If reader Is Nothing Then Throw New ArgumentNullException("reader")

            ' Reading always restarts at position 0, since all set offsets are absolute. The
            ' stream must be seekable.
            reader.BaseStream.Seek(0, SeekOrigin.Begin)
            Read(reader)
        End Sub

        ''' <summary>
        '''     Reads the content of the <see cref="PropertySetStore">PropertySetStore</see> from a <see cref="Stream">Stream</see>.
        ''' </summary>
        ''' <param name="stream">The stream instance instancing the data.</param>
        Public Sub ReadFrom(ByVal stream As System.IO.Stream)
            If stream Is Nothing Then Throw New ArgumentNullException("stream")
            stream.Seek(0, SeekOrigin.Begin)

            ' Disposing the BinaryReader also closes the caller's stream.
            Using _BReader As New BinaryReader(stream)
                ReadFrom(_BReader)
            End Using
        End Sub

#End Region

#Region "Private Methods"

        Private Sub Read(ByVal reader As BinaryReader)
            Dim _ByteOrder As Int16 = reader.ReadInt16
            ' -2 is 0xFFFE read little-endian, stored as the bytes FE FF.
            If _ByteOrder <> -2 Then ' 0xFFFE
                Throw New InvalidPropertySetExeception(String.Format("'0x{0:X4}' is not a legal byte order.", _ByteOrder))
            End If

            _Version = reader.ReadInt16
            If _Version <> 0 AndAlso _Version <> 1 Then
                Throw New InvalidPropertySetExeception(String.Format("'{0}' is not a legal version number.", _Version))
            End If

            _MajorVersion = reader.ReadByte
            _MinorVersion = reader.ReadByte
            _SystemIdentifier = reader.ReadInt16
            ' The header up to and including the set count is 28 bytes.
            _CLSID = New Guid(reader.ReadBytes(16))

            Dim _PropertySetEntries As New List(Of PropertySetEntry)
            Dim _NumPropertySets As Int32 = reader.ReadInt32
            ' A count of 0, or any count above 2, is rejected before any entry is read.
            If _NumPropertySets <> 1 AndAlso _NumPropertySets <> 2 Then Throw New InvalidPropertySetExeception("There MUST be exactly 1 or 2 PropertySet entries in a PropertySet store.")

            For i As Int32 = 0 To _NumPropertySets - 1
                ' Each entry is 20 bytes: a 16-byte FMTID followed by a 4-byte offset.
                Dim _PropertySetEntry As New PropertySetEntry With {.FMTID = New Guid(reader.ReadBytes(16)), .Offset = reader.ReadInt32}
                _PropertySetEntries.Add(_PropertySetEntry)
            Next

            ' All headers are read first, because each set seeks to its own offset.
            For Each _PropertySetEntry As PropertySetEntry In _PropertySetEntries
                Dim _PropertySet As New PropertySet(_PropertySetEntry.FMTID, _PropertySetEntry.Offset)
                _PropertySet.ReadFrom(reader)
                _PropertySets.Add(_PropertySet)
            Next
        End Sub

#End Region

    End Class '_PropertySetStore

#End Region

#Region "PropertyValue"

    ''' <summary>
    '''     Represents the Property Value format.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Unicode)>
    Public Structure PropertyValue

#Region "Public Member Declarations"

        ''' <summary>
        '''     Specifies the type of property value.
        ''' </summary>
        Public Type As VarType

        ''' <summary>
        '''     Specifies the property value.
        ''' </summary>
        ''' <remarks>
        '''     Actual data type(s) must match the semantics implied by the property type.
        ''' </remarks>
        Public Data As Object

#End Region

#Region "Public Methods"

        ''' <summary>
        '''     Retrieves the string representation of the current <see cref="PropertyValue">PropertyValue</see>.
        ''' </summary>
        ''' <returns>A String.</returns>
        Public Overrides Function ToString() As String
            ' Convert.ToString(Nothing) gives an empty string, so null data shows as "Data: {}".
            ' Data 42 shows as "Data: {42}". An array shows its type name, e.g. "System.String[]".
            Return String.Format("{{Type: {0} Data: {{{1}}}}}", Type, Convert.ToString(Data))
        End Function

#End Region

    End Structure

#End Region

End Namespace
#End Region
