' Shows the shell's folder-picking dialog through COM and reports the chosen folder or folders.
' SelectedPath is both the starting folder passed in and the single-select result written back.
' Multi-select mode instead fills MultipleSelectedPaths, whose list exists only when the instance
' was built with New(True). The COM dialog is created and released inside each ShowDialog call, so
' nothing is kept between calls.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Components
Public Class FolderBrowserNative
  Implements IDisposable

  Private _allowMultiSelect As Boolean = False
  Private _selectedPaths As List(Of String)
  Private _selectedPath As String
  Private _isDisposed As Boolean

  <System.Runtime.InteropServices.DllImport("user32.dll")>
  Private Shared Function GetActiveWindow() As IntPtr
  End Function

  ''' <summary>
  ''' With this constructor multi-select is off and MultipleSelectedPaths stays Nothing.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(allowMultiSelect As Boolean)
    Me._allowMultiSelect = allowMultiSelect

    If Me._allowMultiSelect Then
      Me._selectedPaths = New List(Of String)
    End If
  End Sub

  Public Property SelectedPath As String
    Get
      Return Me._selectedPath
    End Get
    Set(value As String)
      Me._selectedPath = value
    End Set
  End Property

  Public ReadOnly Property MultipleSelectedPaths As List(Of String)
    Get
      Return Me._selectedPaths
    End Get
  End Property

  Public Function ShowDialog(owner As IWin32Window) As DialogResult
    Dim dwOptions As NativeMethods.FOS
    Dim pidl As IntPtr

    ' Without an owner, the dialog is parented to the calling thread's active window.
    Dim hwndOwner As IntPtr = If(owner IsNot Nothing,
                              owner.Handle,
                              GetActiveWindow())

    Dim dialog As IFileOpenDialog = New NativeFileOpenDialog()

    Try
      Dim selectedShellItem As IShellItem = Nothing

      If Not String.IsNullOrEmpty(Me.SelectedPath) Then
        Dim dwAttributes As UInteger = 0
        If NativeMethods.SHParseDisplayName(Me.SelectedPath, pidl, dwAttributes) = 0 Then
          If NativeMethods.SHCreateShellItem(IntPtr.Zero, IntPtr.Zero, pidl, selectedShellItem) = 0 Then
            dialog.SetFolder(selectedShellItem)
          End If
          ' The shell item holds its own copy of the item list, so the parsed one is freed here.
          Marshal.FreeCoTaskMem(pidl)
        End If
      End If

      dialog.GetOptions(dwOptions)

      ' The dialog's existing options are kept, and folder picking plus file-system-only results
      ' are added, so SIGDN_FILESYSPATH below yields real paths.
      dwOptions = dwOptions Or
                  NativeMethods.FOS.FOS_PICKFOLDERS Or
                  NativeMethods.FOS.FOS_FORCEFILESYSTEM

      If Not Me._allowMultiSelect Then
        dialog.SetOptions(dwOptions)
      Else
        dialog.SetOptions(dwOptions Or NativeMethods.FOS.FOS_ALLOWMULTISELECT)
      End If

      Dim hr As Integer = dialog.Show(hwndOwner)

      ' The code treats this HRESULT as the user cancelling; any other non-zero result becomes
      ' Abort, and neither path changes SelectedPath or the list.
      If hr = &H800704C7 Then
        Return Windows.Forms.DialogResult.Cancel

      ElseIf hr <> 0 Then
        Return Windows.Forms.DialogResult.Abort

      End If

      If Not Me._allowMultiSelect Then
        dialog.GetResult(selectedShellItem)

        Dim filePath As String = String.Empty
        selectedShellItem.GetDisplayName(NativeMethods.SIGDN.SIGDN_FILESYSPATH, filePath)
        ' Only SelectedPath is written in single-select mode; in multi-select mode it keeps its
        ' previous value.
        Me.SelectedPath = filePath

      Else
        Dim items As IShellItemArray = Nothing
        dialog.GetResults(items)
        Me._selectedPaths.Clear()

        Dim itemCount As UInteger = 0
        items.GetCount(itemCount)

        For i As UInteger = 0 To itemCount - 1
          Dim item As IShellItem = Nothing
          If (items.GetItemAt(i, item) = 0) Then
            Dim filePath As String = String.Empty
            item.GetDisplayName(NativeMethods.SIGDN.SIGDN_FILESYSPATH, filePath)
            ' The list holds only this call's choice; it was cleared above.
            Me._selectedPaths.Add(filePath)

          End If
        Next

      End If

      Return Windows.Forms.DialogResult.OK

    Finally
      ' Runs on every exit, including the Cancel and Abort returns and exceptions, so the COM
      ' object is released each time.
      Marshal.ReleaseComObject(dialog)

    End Try

  End Function

  Public Shared Function IsSupportedPlatform() As Boolean
    ' Accepts only NT-family Windows with major version 6 or later; ShowDialog does not call this
    ' check itself, so callers must.
    Return Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6
  End Function

  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Only records disposal; no COM object outlives ShowDialog, so nothing else is held here.
    Me._isDisposed = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
End Class
End Namespace
