Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Extensions

    <HideModuleName>
    Public Module SynchronizeInvoke

        ''' <summary>
        ''' Safely calls a Sub in the main UI thread from a background thread.
        ''' </summary>
        ''' <param name="sync"></param>
        ''' <param name="action"></param>
        ''' <param name="args"></param>
        ''' <remarks>If the calling context is the UI thread it is OK to invoke the Sub.</remarks>
        <Extension>
        Public Sub SafeInvoke(ByVal sync As ISynchronizeInvoke,
																				ByVal action As Action,
																				ByVal args As Object())
            ' Invoke blocks until the delegate has run on the thread that owns sync.
            If sync.InvokeRequired Then
                sync.Invoke(action, args)
            Else
                ' Already on the owning thread, so the delegate runs synchronously here and args
                ' is not passed.
                action.Invoke()
            End If
        End Sub

        ''' <summary>
        ''' Safely starts a call of a Sub in the main UI thread without waiting for it.
        ''' </summary>
        ''' <param name="sync">ISynchronizeInvoke Extends Form, Control, etc.</param>
        ''' <param name="action">The Sub to invoke.</param>
        ''' <param name="args">Any required args.</param>
        ''' <remarks>If the calling context is the UI thread the Sub is invoked directly.</remarks>
        <Extension>
        Public Sub SafeBeginInvoke(ByVal sync As ISynchronizeInvoke,
																				ByVal action As Action,
																				ByVal args As Object())
            ' Queues the delegate and returns at once. Exceptions it throws surface on the owning
            ' thread, not here.
            If sync.InvokeRequired Then
                sync.BeginInvoke(action, args)
            Else
                ' On the owning thread the delegate runs immediately, so the caller waits for it
                ' in this case.
                action.Invoke()
            End If
        End Sub
    End Module
End Namespace
