Imports System.Runtime.InteropServices

Namespace Components
''' <summary>
''' The shell's COM IFileOpenDialog (shobjidl.h). COM interop does not follow interface inheritance,
''' so the methods of IModalWindow and IFileDialog come first, in vtable order, as far as GetResults.
''' </summary>
<ComImport(), Guid("D57C7288-D4AD-4768-BE02-9D969532D960"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IFileOpenDialog
  ' IModalWindow
  ''' <summary>Returns the HRESULT: 0 on OK, HRESULT_FROM_WIN32(ERROR_CANCELLED) on Cancel.</summary>
  <PreserveSig()>
  Function Show(hwndOwner As IntPtr) As Integer

  ' IFileDialog
  Sub SetFileTypes(cFileTypes As UInteger, rgFilterSpec As IntPtr)
  Sub SetFileTypeIndex(iFileType As UInteger)
  Sub GetFileTypeIndex(ByRef piFileType As UInteger)
  Sub Advise(pfde As IntPtr, ByRef pdwCookie As UInteger)
  Sub Unadvise(dwCookie As UInteger)
  Sub SetOptions(fos As NativeMethods.FOS)
  Sub GetOptions(ByRef pfos As NativeMethods.FOS)
  Sub SetDefaultFolder(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem)
  Sub SetFolder(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem)
  Sub GetFolder(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
  Sub GetCurrentSelection(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
  Sub SetFileName(<MarshalAs(UnmanagedType.LPWStr)> pszName As String)
  Sub GetFileName(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByRef pszName As String)
  Sub SetTitle(<MarshalAs(UnmanagedType.LPWStr)> pszTitle As String)
  Sub SetOkButtonLabel(<MarshalAs(UnmanagedType.LPWStr)> pszText As String)
  Sub SetFileNameLabel(<MarshalAs(UnmanagedType.LPWStr)> pszLabel As String)
  Sub GetResult(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
  Sub AddPlace(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem, fdap As Integer)
  Sub SetDefaultExtension(<MarshalAs(UnmanagedType.LPWStr)> pszDefaultExtension As String)
  Sub Close(hr As Integer)
  Sub SetClientGuid(<[In]()> ByRef guid As Guid)
  Sub ClearClientData()
  Sub SetFilter(pFilter As IntPtr)

  ' IFileOpenDialog
  Sub GetResults(<MarshalAs(UnmanagedType.Interface)> ByRef ppenum As IShellItemArray)
End Interface
End Namespace
