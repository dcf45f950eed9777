Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Namespace SourceUtils

    ''' <summary>
    ''' A read-only, seekable stream over a raw disk. On Windows a path such as "\\.\PHYSICALDRIVE0"
    ''' opens through CreateFile, the length comes from IOCTL_DISK_GET_LENGTH_INFO and reads are widened
    ''' to whole sectors, as a disk handle needs. Elsewhere the path opens as a file, so a disk image
    ''' stands in for the device.
    ''' </summary>
    Public Class DiskStream
        Inherits Stream

        Private ReadOnly _stream As FileStream
        Private ReadOnly _length As Long
        ''' <summary>
        ''' Starts at 1, so the sector rounding in Read changes nothing for plain files. It also
        ''' stays 1 when the geometry query fails or reports zero bytes per sector.
        ''' </summary>
        Private ReadOnly _sectorSize As Integer = 1
        ''' <summary>
        ''' The logical read position. Read seeks the underlying stream itself before each read, so
        ''' the inner stream's position never matters.
        ''' </summary>
        Private _position As Long

        Public Sub New(path As String)
            ' Off Windows the path opens as an ordinary file with read-write sharing, and the
            ' sector size stays 1.
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
                _stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                _length = _stream.Length
                Return
            End If

            Dim handle As SafeFileHandle = NativeMethods.CreateFile(path, NativeConstants.GENERIC_READ,
                NativeConstants.FILE_SHARE_READ Or NativeConstants.FILE_SHARE_WRITE, IntPtr.Zero, NativeConstants.OPEN_EXISTING, 0, IntPtr.Zero)
            ' A failed CreateFile returns an invalid handle instead of throwing. The last Win32
            ' error becomes the exception's HResult.
            If handle.IsInvalid Then
                Throw New IOException("Cannot open " & path, Marshal.GetHRForLastWin32Error())
            End If
            Try
                Dim bytesReturned As Integer
                ' The length is required, because Read uses it to bound every request. Failure
                ' throws.
                If Not NativeMethods.DeviceIoControl(handle, NativeConstants.EIoControlCode.DiskGetLengthInfo, IntPtr.Zero, 0, _length, 8, bytesReturned, IntPtr.Zero) Then
                    Throw New IOException("Cannot read the length of " & path, Marshal.GetHRForLastWin32Error())
                End If
                Dim geometry As New NativeMethods.DiskGeometry
                ' Geometry is optional. If the query fails, the sector size keeps its default of
                ' 1.
                If NativeMethods.DeviceIoControl(handle, NativeConstants.EIoControlCode.DiskGetDriveGeometry, IntPtr.Zero, 0, geometry, Marshal.SizeOf(geometry), bytesReturned, IntPtr.Zero) AndAlso
                   geometry.BytesPerSector > 0 Then
                    _sectorSize = geometry.BytesPerSector
                End If
                ' Unbuffered, so every read goes to the device at the sector-aligned position given.
                _stream = New FileStream(handle, FileAccess.Read, 1)
            Catch
                ' Once CreateFile succeeds, any later failure closes the handle before rethrowing,
                ' since no FileStream owns it yet.
                handle.Dispose()
                Throw
            End Try
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return _length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _position
            End Get
            Set(value As Long)
                Seek(value, SeekOrigin.Begin)
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' Reads nothing at or past the end or for a non-positive count. Otherwise count is
            ' clipped to the bytes left.
            If _position >= _length OrElse count <= 0 Then Return 0
            count = CInt(Math.Min(count, _length - _position))

            ' The whole sectors holding the asked bytes are read, then the asked part copied out.
            Dim start As Long = _position - (_position Mod _sectorSize)
            ' Example with 512-byte sectors, position 1000 and count 100: start is 1000 - 488 =
            ' 512, and finish 1100 rounds up to 1536, capped at the length. The buffer then holds
            ' 1024 bytes.
            Dim finish As Long = _position + count
            ' The outer Mod makes an already aligned finish add 0 rather than a whole extra
            ' sector.
            finish = Math.Min(_length, finish + (_sectorSize - finish Mod _sectorSize) Mod _sectorSize)
            Dim data(CInt(finish - start) - 1) As Byte
            Dim total As Integer = 0
            _stream.Seek(start, SeekOrigin.Begin)
            ' A read may return fewer bytes than asked for. So this loops until the buffer is full
            ' or a read returns 0.
            Do While total < data.Length
                Dim n As Integer = _stream.Read(data, total, data.Length - total)
                If n = 0 Then Exit Do
                total += n
            Loop

            Dim skip As Integer = CInt(_position - start)
            ' In the example, skip is 488 and up to 100 bytes are copied. A short device read
            ' copies fewer bytes, and never a negative count.
            Dim copied As Integer = Math.Max(0, Math.Min(count, total - skip))
            System.Buffer.BlockCopy(data, skip, buffer, offset, copied)
            _position += copied
            Return copied
        End Function

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Dim target As Long = offset
            If origin = SeekOrigin.Current Then target += _position
            If origin = SeekOrigin.End Then target += _length
            ' Seeking past the end is allowed, and Read then returns 0. Only a negative target
            ' throws.
            If target < 0 Then Throw New IOException("Seek before the start of the disk.")
            _position = target
            Return _position
        End Function

        ''' <summary>
        ''' Nothing is ever written, so there is nothing to flush.
        ''' </summary>
        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Disposing the FileStream also closes the disk handle it was built on.
            If disposing AndAlso _stream IsNot Nothing Then _stream.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
