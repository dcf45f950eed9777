Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Windows API declarations (kernel32, shell32) shared by the library: the sparse-file control of
''' FileStreamExtension, the raw disk access of DiskStream and the folder dialog of FolderBrowserNative.
''' </summary>
Friend NotInheritable Class NativeMethods

    ''' <summary>FILEOPENDIALOGOPTIONS used by the folder dialog.</summary>
    <Flags()>
    Friend Enum FOS As UInteger
        FOS_PICKFOLDERS = &H20
        FOS_FORCEFILESYSTEM = &H40
        FOS_ALLOWMULTISELECT = &H200
    End Enum

    ''' <summary>The form of an item's name given by IShellItem.GetDisplayName.</summary>
    Friend Enum SIGDN As UInteger
        SIGDN_FILESYSPATH = &H80058000UI
    End Enum

    ''' <summary>DISK_GEOMETRY, the answer to IOCTL_DISK_GET_DRIVE_GEOMETRY.</summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure DiskGeometry
        Public Cylinders As Long
        Public MediaType As Integer
        Public TracksPerCylinder As Integer
        Public SectorsPerTrack As Integer
        Public BytesPerSector As Integer
    End Structure

    Private Sub New()
    End Sub

    <DllImport("kernel32.dll", EntryPoint:="CreateFileW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Friend Shared Function CreateFile(lpFileName As String, dwDesiredAccess As UInteger, dwShareMode As UInteger, lpSecurityAttributes As IntPtr, dwCreationDisposition As UInteger, dwFlagsAndAttributes As UInteger, hTemplateFile As IntPtr) As SafeFileHandle
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function DeviceIoControl(hDevice As SafeFileHandle, dwIoControlCode As NativeConstants.EIoControlCode, lpInBuffer As IntPtr, nInBufferSize As Integer, lpOutBuffer As IntPtr, nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByRef lpOverlapped As NativeOverlapped) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>DeviceIoControl answering in a 64-bit value, such as GET_LENGTH_INFORMATION.</summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function DeviceIoControl(hDevice As SafeFileHandle, dwIoControlCode As NativeConstants.EIoControlCode, lpInBuffer As IntPtr, nInBufferSize As Integer, ByRef lpOutBuffer As Long, nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, lpOverlapped As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>DeviceIoControl answering in a DISK_GEOMETRY.</summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function DeviceIoControl(hDevice As SafeFileHandle, dwIoControlCode As NativeConstants.EIoControlCode, lpInBuffer As IntPtr, nInBufferSize As Integer, ByRef lpOutBuffer As DiskGeometry, nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, lpOverlapped As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("shell32.dll", EntryPoint:="SHParseDisplayName", CharSet:=CharSet.Unicode)>
    Private Shared Function SHParseDisplayNameNative(pszName As String, pbc As IntPtr, ByRef ppidl As IntPtr, sfgaoIn As UInteger, ByRef psfgaoOut As UInteger) As Integer
    End Function

    ''' <summary>
    ''' The item ID list (PIDL) of a parsed path, with no bind context and no attributes asked for.
    ''' Returns an HRESULT, 0 on success; the caller frees ppidl with CoTaskMemFree.
    ''' </summary>
    Friend Shared Function SHParseDisplayName(pszName As String, ByRef ppidl As IntPtr, ByRef psfgaoOut As UInteger) As Integer
        Return SHParseDisplayNameNative(pszName, IntPtr.Zero, ppidl, 0, psfgaoOut)
    End Function

    <DllImport("shell32.dll")>
    Friend Shared Function SHCreateShellItem(pidlParent As IntPtr, psfParent As IntPtr, pidl As IntPtr, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef ppsi As Components.IShellItem) As Integer
    End Function

End Class
