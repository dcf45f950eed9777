Imports System.Runtime.InteropServices

Namespace Components
''' <summary>
''' The shell's COM IShellItemArray (shobjidl.h), as far as GetItemAt in its vtable order.
''' </summary>
<ComImport(), Guid("B63EA76D-1F85-456F-A19C-48159EFA858B"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Friend Interface IShellItemArray
  Sub BindToHandler(pbc As IntPtr, <[In]()> ByRef bhid As Guid, <[In]()> ByRef riid As Guid, ByRef ppvOut As IntPtr)
  Sub GetPropertyStore(flags As Integer, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
  Sub GetPropertyDescriptionList(keyType As IntPtr, <[In]()> ByRef riid As Guid, ByRef ppv As IntPtr)
  Sub GetAttributes(attribFlags As Integer, sfgaoMask As UInteger, ByRef psfgaoAttribs As UInteger)
  Sub GetCount(ByRef pdwNumItems As UInteger)
  ''' <summary>Returns the HRESULT, 0 when the item was given.</summary>
  <PreserveSig()>
  Function GetItemAt(dwIndex As UInteger, <MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem) As Integer
End Interface
End Namespace
