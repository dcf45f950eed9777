' Turns off a control's repainting while many changes are made and turns it back on afterwards, by
' sending the redraw message straight to the control's default window procedure. One counter,
' shared by every control, nests the calls: only the first SuspendPaint stops drawing, and only
' the matching last ResumePaint restarts it. Each SuspendPaint therefore needs one later
' ResumePaint.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Namespace Extensions

    ''' <summary>
    ''' The ControlExtension is a set of extension methods for WinForm controls.
    ''' </summary>
    ''' <remarks></remarks>
    <HideModuleName()> _
    Public Module ControlExtension

        Private WM_SETREDRAW As Integer = &HB
        Private suspendDrawCount As Integer = 0

        ''' <summary>
        ''' SuspendDrawing
        ''' </summary>
        ''' <param name="ctrl"></param>
        ''' <remarks></remarks>
        <Extension()>
        Public Sub SuspendPaint(ctrl As Control)

            ' A wParam of zero tells the window to stop redrawing.
            If suspendDrawCount = 0 Then

                Dim m As Message = Message.Create(ctrl.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
                Dim w As NativeWindow = NativeWindow.FromHandle(ctrl.Handle)

                w.DefWndProc(m)

            End If

            suspendDrawCount += 1

        End Sub

        ''' <summary>
        ''' ResumeDrawing
        ''' </summary>
        ''' <param name="ctrl"></param>
        ''' <remarks></remarks>
        <Extension()>
        Public Sub ResumePaint(ctrl As Control)

            suspendDrawCount -= 1

            ' A wParam of 1 turns drawing back on, and Invalidate then forces one repaint so that
            ' changes made while suspended show up. Example: two suspends then two resumes move
            ' the counter 1, 2, 1, 0, and only the last resume reaches this branch.
            If suspendDrawCount = 0 Then

                Dim wparam As IntPtr = New IntPtr(1)
                Dim m As Message = Message.Create(ctrl.Handle, WM_SETREDRAW, wparam, IntPtr.Zero)
                Dim w As NativeWindow = NativeWindow.FromHandle(ctrl.Handle)

                w.DefWndProc(m)
                ctrl.Invalidate()

            End If

        End Sub

    End Module

End Namespace
