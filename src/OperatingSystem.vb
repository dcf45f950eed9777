' Maps a Windows major and minor version pair to a display name from Strings.WindowsNames, using
' one nested Select Case per known major version. Any pair not listed, including negative numbers,
' returns UnknownWindows instead of raising an error.
#Region "Option Statements"
Option Explicit On
Option Infer Off
Option Strict On
#End Region

#Region "Imports Statements"
Imports System.Runtime.InteropServices
#End Region


Public Class OperatingSystem

    ''' <summary>
    ''' The caller's integers are used as given, with no range check.
    ''' </summary>
    Public Shared Function GetOSNameFromVersion( _
                            ByVal majorVersion As Integer, _
                            ByVal minorVersion As Integer _
                         ) As String

        Select Case majorVersion

            ' Major 5 covers minors 0 to 2. For example, 5.1 returns WindowsXP and 5.3 returns
            ' UnknownWindows.
            Case 5
                Select Case minorVersion
                    Case 0
                        Return Strings.WindowsNames.Windows2000
                    Case 1
                        Return Strings.WindowsNames.WindowsXP
                    Case 2
                        Return Strings.WindowsNames.WindowsServer2003
                    Case Else
                        Return Strings.WindowsNames.UnknownWindows
                End Select

                ' Windows Vista - Windows 8.1
            Case 6
                ' Major 6 covers minors 0 through 3. For example, 6.4 or higher returns
                ' UnknownWindows.
                Select Case minorVersion
                    Case 0
                        Return Strings.WindowsNames.WindowsVista
                    Case 1
                        Return Strings.WindowsNames.Windows7
                    Case 2
                        Return Strings.WindowsNames.Windows8
                    Case 3
                        Return Strings.WindowsNames.Windows8_1
                    Case Else
                        Return Strings.WindowsNames.UnknownWindows
                End Select

            ' Only 10.0 is recognized. The minor number is still checked, so 10.1 returns
            ' UnknownWindows.
            Case 10
                Select Case minorVersion
                    Case 0
                        Return Strings.WindowsNames.Windows10
                    Case Else
                        Return Strings.WindowsNames.UnknownWindows
                End Select

            Case Else
                Return Strings.WindowsNames.UnknownWindows

        End Select

    End Function

End Class
