Imports System.Runtime.InteropServices

Namespace Components
''' <summary>
''' The shell's COM IShellItem (shobjidl.h), as far as GetDisplayName in its vtable order. Not the
''' Shell namespace's own IShellItem.
''' </summary>
<ComImport(), Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IShellItem
  Sub BindToHandler(pbc As IntPtr, <[In]()> ByRef bhid As Guid, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
  Sub GetParent(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
  Sub GetDisplayName(sigdnName As NativeMethods.SIGDN, <Out(), MarshalAs(UnmanagedType.LPWStr)> ByRef ppszName As String)
End Interface
End Namespace
