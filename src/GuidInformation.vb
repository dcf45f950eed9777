''' <summary>
''' Represents a globally unique identifier (GUID) with a 
''' time-based format.
''' </summary>
''' <remarks></remarks>
Public Class GuidInformation
    ''' <summary>
    ''' Contains the components of a time-based GUID.
    ''' </summary>
    ''' <remarks>
    ''' See http://www.codeproject.com/dotnet/cguidgenerator.asp 
    ''' (Date.Timestamp member) for information about the use of extra 
    ''' bytes for this field.
    ''' </remarks>
    Private Structure GUID_SPLIT
        ''' <summary>
        ''' Only a version 1 GUID of variant 2 fills Time, ClockSequence, Node and Multicast.
        ''' Other GUIDs leave them at their defaults.
        ''' </summary>
        Public VariantReserved As UInt16
        Public Version As UInt16
        Public Time As DateTime
        Public ClockSequence As UInt16
        Public Node As String
        Public Multicast As Boolean
    End Structure

    Private split As GUID_SPLIT = New GUID_SPLIT()
    Private guidString As String = String.Empty

    ''' <summary>
    ''' Initializes a new instance of the GuidInformation class.
    ''' </summary>
    ''' <param name="value">A pointer to an array containing 16 bytes 
    ''' with which to initialize the GUID.</param>
    ''' <remarks>Intended for use with GUIDs create by COM functions.</remarks>
    Public Sub New(ByVal value As Byte())
        ' For any other length nothing is assigned. Node stays Nothing and ToString returns
        ' "{}".
        If value.Length = 16 Then AssignValues(value)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the GuidInformation class.
    ''' </summary>
    ''' <param name="value">The GUID in string form.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal value As String)
        ' An unparsable string is ignored and leaves the same empty state as a wrong-length
        ' array.
        Try
            Dim guid As New Guid(value)
            Me.AssignValues(guid.ToByteArray())
        Catch ex As FormatException
        End Try
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GuidInformation"></see> 
    ''' class with a <see cref="Guid"></see>.
    ''' </summary>
    ''' <param name="value">The <see cref="Guid"></see> class to create 
    ''' the GUID from.</param>
    Public Sub New(ByVal value As Guid)
        Me.AssignValues(value.ToByteArray())
    End Sub

    ''' <summary>
    ''' Returns the reserved variant. (See the description of the 
    ''' constructor for more information.)
    ''' </summary>
    Public ReadOnly Property ReservedVariant() As UInt16
        Get
            Return Me.split.VariantReserved
        End Get
    End Property
    ''' <summary>
    ''' Returns the time-based GUID version.
    ''' </summary>
    Public ReadOnly Property Version() As UInt16
        Get
            Return Me.split.Version
        End Get
    End Property
    ''' <summary>
    ''' Returns the creation time. (See the description of the 
    ''' constructor for more information.)
    ''' </summary>
    Public ReadOnly Property Time() As DateTime
        Get
            Return Me.split.Time
        End Get
    End Property
    ''' <summary>
    ''' Returns the clock sequence number. (See the description of the 
    ''' constructor for more information.)
    ''' </summary>
    Public ReadOnly Property ClockSequence() As UInt16
        Get
            Return Me.split.ClockSequence
        End Get
    End Property
    ''' <summary>
    ''' Returns the node address, which should match the network card MAC 
    ''' address.
    ''' </summary>
    Public ReadOnly Property Node() As String
        Get
            Return Me.split.Node
        End Get
    End Property
    ''' <summary>
    ''' Returns a flag that indicates whether the GUID was assigned a 
    ''' random node address. (See the description of the constructor for 
    ''' more information.)
    ''' </summary>
    Public ReadOnly Property Multicast() As Boolean
        Get
            Return Me.split.Multicast
        End Get
    End Property
    ''' <summary>
    ''' Returns the GUID in string form.
    ''' </summary>
    ''' <returns>The GUID in string form.</returns>
    Public Overrides Function ToString() As String
        ' Guid.ToString() gives the unbraced "D" format, so GUIDs stored by AssignValues take
        ' the brace-adding path below.
        If (Me.guidString.StartsWith("{") = True) Then
            Return Me.guidString.ToUpperInvariant()
        End If
        Return ("{" + (Me.guidString.ToUpperInvariant() + "}"))
    End Function
    Private Sub AssignValues(ByVal value As Byte())
        Me.guidString = New Guid(value).ToString()
        Me.split.Node = String.Empty

        ' The top two bits of byte 8 hold the variant. The value 2 (binary 10) is the RFC 4122
        ' layout.
        Me.split.VariantReserved = CType((value(8) And 192) >> 6, UInt16)
        If (Me.split.VariantReserved = 2) Then
            ' ToByteArray stores the first three fields little-endian, so the version nibble
            ' is the high half of byte 7.
            Me.split.Version = CType((value(7) And 240) >> 4, UInt16)
            If (Me.split.Version = 1) Then
                ' A 14-bit value: the low 6 bits of byte 8 followed by all of byte 9.
                Me.split.ClockSequence = CType((((value(8) And 63) << 8) + value(9)), UInt16)
                ' Bytes 0–7 read little-endian give time_low, time_mid and time_hi_and_version
                ' in order. The mask is 2^60-1, which drops the 4 version bits and leaves the
                ' 60-bit timestamp.
                Me.split.Time = DateConverter.FromGregorianTime((System.BitConverter.ToInt64(value, 0) And 1152921504606846975L))
                ' Bytes 10–15 as hyphenated hex, for example "00-1A-2B-3C-4D-5E".
                Me.split.Node = System.BitConverter.ToString(value, 10, 6)
                ' The low bit of the first node byte is the multicast flag.
                Me.split.Multicast = ((value(10) And 1) <> 0)
            End If
        End If
    End Sub
End Class
