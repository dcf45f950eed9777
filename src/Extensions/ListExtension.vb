' Overloads of Add on a list of text lines format each line with String.Format, optionally
' indented by a number of spaces, and AppendLine adds an empty line.
Imports System.Runtime.CompilerServices

#Const EncryptStrings = "True"

Namespace Extensions

    <HideModuleName()> _
    Public Module ListExtension

        <Extension()>
        Public Sub Add(info As List(Of String), format As String, arg As Object)
            info.Add(String.Format(format, arg))
        End Sub

        <Extension()>
        Public Sub Add(info As List(Of String), format As String, ParamArray args As Object())
            info.Add(String.Format(format, args))
        End Sub

        ''' <summary>
        ''' Example: padLeft 2, format "Size: {0}" and arg 5 add "  Size: 5". A negative padLeft
        ''' makes New String throw.
        ''' </summary>
        <Extension()>
        Public Sub Add(info As List(Of String), padLeft As Integer, format As String, arg As Object)

            Dim pad As String = New String(" "c, padLeft)

            info.Add(String.Format("{0}{1}", pad, String.Format(format, arg)))

        End Sub

        <Extension()>
        Public Sub Add(info As List(Of String), padLeft As Integer, format As String, ParamArray args As Object())

            Dim pad As String = New String(" "c, padLeft)

            info.Add(String.Format("{0}{1}", pad, String.Format(format, args)))

        End Sub

        ''' <summary>
        ''' Adds an empty string, which shows as a blank line when the list is written out line by
        ''' line.
        ''' </summary>
        <Extension()>
        Public Sub AppendLine(info As List(Of String))

            info.Add(String.Empty)

        End Sub

    End Module

End Namespace
