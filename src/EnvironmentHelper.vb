' Gathers facts about the host and the running program: folder paths, operating-system and
' time-zone text, details read from the registry, a link time taken from the program's own file,
' an internet check and a clock reading from a time server. Every member is shared and keeps no
' state, so each call reads the system afresh and calls can come in any order.
' GetOperatingSystemInfo builds on GetArchitectureInfo, and GetDebugAppInfo builds on
' GetExecutingAssemblyBuildDate. The registry readers open keys read-only under the local-machine
' hive.
Option Strict On
Option Explicit On
Option Infer Off


Imports RENLAVO.Utilities.z

Public NotInheritable Class EnvironmentHelper

    Public Const Space As String = " "
    Public Shared ReadOnly Property NewLine As String
        Get
            Return Environment.NewLine
        End Get
    End Property

    ''' <summary>
    ''' Returns the directory of the file that holds this class's own assembly, which may differ
    ''' from the host executable's folder when the class is loaded from a library.
    ''' </summary>
    Public Shared Function ApplicationPath() As String

        Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)

    End Function

    Public Shared Function GetOperatingSystemInfo() As String

        ' Joins the OS name, the two-valued architecture text, the installed UI culture, the
        ' default encoding's name and its code page, with one fixed separator between them.
        Return String.Join(ik(1784666211), My.Computer.Info.OSFullName.Trim(), GetArchitectureInfo(), My.Computer.Info.InstalledUICulture, Text.Encoding.Default.EncodingName.ToString(), Text.Encoding.Default.CodePage)

    End Function

    Public Shared Function GetTimeZoneInfo() As String

        Return TimeZoneInfo.Local.DisplayName + ik(1784666229) + TimeZoneInfo.Local.Id + ik(1784667879)

    End Function

    Public Shared Function GetArchitectureInfo() As String

        Dim Architecture As String
        Dim RegKey As Microsoft.Win32.RegistryKey

        Architecture = String.Empty
        ' When the key is absent, Architecture stays empty, fails the Contains test and the second
        ' fixed string is returned.
        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ik(1784666237), False)

        If RegKey IsNot Nothing Then
            Architecture = RegKey.GetValue(ik(1784666174)).ToString
        End If

        ' The result is one of two fixed strings, chosen by whether the registry value contains a
        ' fixed substring; no other value is ever returned.
        If Architecture.Contains(ik(1784666333)) Then
            Return ik(1784666340)
        Else
            Return ik(1784666350)
        End If

    End Function

    Public Shared Function IsVMWare() As Boolean

        ' Values from up to four registry reads are appended into one string so that a single
        ' substring test covers them all; a missing key adds nothing.
        Dim Sb As New Text.StringBuilder
        Dim RegKey As Microsoft.Win32.RegistryKey

        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ik(1784666352), False)
        If RegKey IsNot Nothing Then
            Sb.Append(RegKey.GetValue(ik(1784666444)))
        End If

        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ik(1784666463), False)
        If RegKey IsNot Nothing Then
            Sb.Append(RegKey.GetValue(ik(1784666444)))
        End If

        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ik(1784666411), False)
        If RegKey IsNot Nothing Then
            Sb.Append(RegKey.GetValue(ik(1784666509)))
        End If

        ' Same key as the previous block, read under a different value name.
        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ik(1784666411), False)
        If RegKey IsNot Nothing Then
            Sb.Append(RegKey.GetValue(ik(1784666524)))
        End If

        ' True when the fixed marker appears anywhere in the combined text, so a match in any one
        ' of the values is enough.
        Return Sb.ToString.Contains(ik(1784666537))

    End Function

    Public Shared Function GetExecutingAssemblyBuildDate() As Date

        Dim FilePath As String = Reflection.Assembly.GetExecutingAssembly.Location

        Try

            Using Br As New IO.BinaryReader(New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read))
                ' Under the PE format, the 32-bit value at byte 60 gives the offset of the PE
                ' header. The link time stamp, in seconds since 1970, sits 8 bytes past that
                ' offset, after the signature, machine and section-count fields.
                Dim Offset As Integer = 60
                Dim Pos As Integer

                Br.BaseStream.Seek(Offset, IO.SeekOrigin.Begin)
                Pos = Br.ReadInt32

                Br.BaseStream.Seek(Pos + 8, IO.SeekOrigin.Begin)
                Return DateConverter.FromUnixSeconds(Br.ReadInt32)

            End Using

        Catch
            ' Any failure while reading or converting comes back as Date.MinValue instead of an
            ' exception.
            Return Date.MinValue
        End Try

    End Function

    Public Shared Function IsConnectedToInternet() As Boolean

        Try

            Using WCtrl As New Net.WebClient

                ' Returns True only if the request opens without an exception. Any failure returns
                ' False. The response is closed at once.
                WCtrl.OpenRead(ik(1784666556)).Close()
                Return True

            End Using

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets current datetime from one of the many available time servers
    ''' </summary>
    ''' <returns>Date</returns>
    Public Shared Function GetNetworkTime() As Date

        Dim Timeservers As Net.IPAddress()
        ' 48 bytes is the size of an NTP packet without extension fields.
        Dim NtpData(47) As Byte
        Dim IntPart As UInt32
        Dim FractPart As UInt32
        Dim NetworkDateTime As Date = Date.UtcNow

        'NTP version 3, Mode 3 => client
        'http://technet.microsoft.com/fr-fr/library/cc767179.aspx
        NtpData(0) = 27S

        Try
            ' Only the first resolved address is tried. A failed lookup, an empty address list, a
            ' refused connection or a silent server all land in the catch, which returns the local
            ' UTC clock.
            Timeservers = Net.Dns.GetHostEntry(ik(1784665683)).AddressList

            Dim Ep As New Net.IPEndPoint(Timeservers(0), 123I)

            Using S As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
                S.Connect(Ep)
                ' Receive waits at most 3000 ms; a timeout throws a SocketException, which the
                ' catch turns into the local clock.
                S.ReceiveTimeout = 3000I
                S.Send(NtpData)
                ' The reply overwrites the request buffer in place.
                S.Receive(NtpData)
                S.Close()
            End Using

            ' Bytes 40 to 47 of an NTP packet hold the transmit timestamp: whole seconds since
            ' 1900, then a 32-bit binary fraction, both sent big-endian, hence the swaps below.
            IntPart = System.BitConverter.ToUInt32(NtpData, 40I)
            FractPart = System.BitConverter.ToUInt32(NtpData, 44I)
            IntPart = BitConverter.SwapEndian(IntPart)
            FractPart = BitConverter.SwapEndian(FractPart)

            ' The fraction is a numerator over 2^32 of one second. Example: IntPart 3900000000 and
            ' FractPart &H80000000 give 3900000000000 + 500 = 3900000000500 ms.
            Dim Milli As Double = CLng(IntPart) * 1000 + CLng(FractPart) * 1000 / &H100000000L
            NetworkDateTime = (New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).AddMilliseconds(CLng(Fix(Milli)))

        Catch
            Return Date.UtcNow
        End Try

        ' The date is already of UTC kind, so ToUniversalTime leaves it unchanged.
        Return (NetworkDateTime.ToUniversalTime())

    End Function

    Public Shared Function GetRegisteredOrganization() As String

        Dim RegKey As Microsoft.Win32.RegistryKey

        ' The value is returned only when both the key and the value exist; otherwise the result
        ' is the empty string.
        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(ik(1784665704), False)

        If RegKey IsNot Nothing _
        AndAlso RegKey.GetValue(ik(1784665637)) IsNot Nothing Then
            Return RegKey.GetValue(ik(1784665637)).ToString
        Else
            Return String.Empty
        End If

    End Function

    Public Shared Function GetTemporaryFolder() As String

        ' GetTempPath ends with a directory separator; dropping the last character yields the
        ' folder path without it.
        Return IO.Path.GetTempPath.Substring(0, IO.Path.GetTempPath().Length - 1)

    End Function

    Public Shared Function GetDesktopFolder() As String

        Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

    End Function

    Public Shared Function GetDoucmentsFolder() As String

        Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)

    End Function

    Public Shared Function GetApplicationDataFolder() As String

        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

    End Function

    Public Shared Function GetLocalApplicationDataFolder() As String

        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

    End Function

    Public Shared Function GetLinkerTimestampUtc(filePath As String) As DateTime

        Dim Buffer(2047) As Byte

        ' Only the first 2048 bytes are read, so the PE header must start early enough that its
        ' offset plus 12 fits inside the buffer, or ToInt32 throws, uncaught here.
        ' FileShare.ReadWrite lets the file open while another process has it open for writing.
        Using Fs As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Fs.Read(Buffer, 0I, Buffer.Length)
        End Using

        Dim Pe_header_offset As Integer = System.BitConverter.ToInt32(Buffer, 60I)
        ' This value is the link time stamp itself, in seconds since 1970 UTC, read 8 bytes past
        ' the start of the PE header.
        Dim Link_datetime_offset As Integer = System.BitConverter.ToInt32(Buffer, Pe_header_offset + 8I)

        Dim Epoch_start As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        Return Epoch_start.AddSeconds(Link_datetime_offset)

    End Function

    Public Shared Function GetDebugAppInfo() As String

        ' Fills a fixed format string with the product name, the major and minor version, the full
        ' product version and the build date in a fixed pattern; a failed date read shows as
        ' Date.MinValue.
        Return String.Format(ik(1784665656), Windows.Forms.Application.ProductName, My.Application.Info.Version.Major, My.Application.Info.Version.Minor, Windows.Forms.Application.ProductVersion, GetExecutingAssemblyBuildDate.ToString(ik(1784665845)))

    End Function

End Class
