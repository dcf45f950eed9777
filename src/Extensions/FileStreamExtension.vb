' Helpers for FileStream: marking a file sparse through a native device control call, checking the
' sparse attribute, and reading a whole file into memory.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading

Namespace Extensions

    <HideModuleName()> _
    Public Module FileStreamExtension

        <Extension()>
        Public Sub SetSparse(fs As FileStream)

            Dim bytesReturned As Int32 = 0
            Dim nativeOverlapped As NativeOverlapped = New NativeOverlapped

            ' Sends the set-sparse control code with no input or output buffer, so the default
            ' setting is applied to the stream's handle.
            NativeMethods.DeviceIoControl(fs.SafeFileHandle, NativeConstants.EIoControlCode.FsctlSetSparse, IntPtr.Zero, 0, IntPtr.Zero, 0, bytesReturned, nativeOverlapped)

        End Sub

        <Extension()>
        Public Function IsSparse(fs As FileStream) As Boolean

            ' Reads the attribute through the file's path, not the open handle, so the result
            ' reflects the file on disk.
            Dim fileIo As FileInfo = New FileInfo(fs.Name)

            Return (fileIo.Attributes And FileAttributes.SparseFile) = FileAttributes.SparseFile

        End Function

        ''' <summary>
        ''' Reads from the start whatever the current position is, and leaves the position at the
        ''' end. CInt throws OverflowException for a file over Int32.MaxValue bytes. The loop keeps
        ''' reading because Read may return fewer bytes than asked: a 10-byte file read as 6 then 4
        ''' fills the buffer in two passes.
        ''' </summary>
        <Extension()>
        Public Function ReadAllBytes(fs As FileStream) As Byte()

            ' __ Read until EOF

            fs.Seek(0, SeekOrigin.Begin)

            Dim offset As Integer = 0
            Dim bytesLength As Integer = CInt(fs.Length)
            Dim buffer() As Byte = New Byte(bytesLength - 1) {}

            Do While bytesLength > 0

                Dim bytesRead As Integer = fs.Read(buffer, offset, bytesLength)
                ' The file ended before its length was filled, for example because it shrank.
                If bytesRead = 0 Then Throw New EndOfStreamException()

                offset += bytesRead
                bytesLength -= bytesRead

            Loop

            Return buffer

        End Function


    End Module

End Namespace
