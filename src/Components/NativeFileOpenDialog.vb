Imports System.Runtime.InteropServices

Namespace Components
''' <summary>
''' The shell's FileOpenDialog coclass: New creates the COM object, which is used through
''' IFileOpenDialog.
''' </summary>
<ComImport(), Guid("DC1C5A9C-E88A-4DDE-A5A1-60F82A20AEF7"), ClassInterface(ClassInterfaceType.None)>
Friend Class NativeFileOpenDialog
End Class
End Namespace
