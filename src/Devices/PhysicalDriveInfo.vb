' Describes a physical disk reached through a \\.\PHYSICALDRIVEn device path. The constructor
' normalizes the given name into a numeric Name and a full Win32Name, then GetDriveSize opens a
' DiskStream to read the length. Only if that succeeds does LoadDeviceInfo read the disk's PnP
' device ID from the registry and parse it into interface, vendor, product, revision, serial
' number, drive type and a virtual flag. GetDrives probes indexes 0 to 31 and builds one instance
' for each device that opens with a nonzero length. All state is set during construction and
' exposed read-only.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.IO
Imports RENLAVO.Utilities.SourceUtils

Namespace Devices
    Public Class PhysicalDriveInfo
        ''' <summary>
        ''' The prefix is 17 characters long, which is why the constructor takes Substring(17) to
        ''' reach the drive number.
        ''' </summary>
        Private Const STR_PHYSICAL_DRIVE As String = "\\.\PHYSICALDRIVE"
        Private _name As String = String.Empty
        Private _interfaceType As String = String.Empty
        Private _pnpDeviceID As String = String.Empty
        Private _vendor As String = String.Empty
        Private _product As String = String.Empty
        Private _revision As String = String.Empty
        Private _win32Name As String = String.Empty
        Private _serialNumber As String = String.Empty
        ''' <summary>
        ''' Set only when the name carries the full device prefix. For a bare name such as "3" it
        ''' stays 0.
        ''' </summary>
        Private _index As Integer
        Private _isVirtual As Boolean
        ''' <summary>
        ''' True when the device could not be opened or its length read, in which case no registry
        ''' details are loaded.
        ''' </summary>
        Private _isError As Boolean
        Private _driveType As DriveType = DriveType.Unknown
        Private _totalSize As Long

        ''' <summary>
        ''' Accepts either a full path such as "\\.\PHYSICALDRIVE2", giving Name "2" and keeping the
        ''' path as Win32Name, or a bare index such as "2".
        ''' </summary>
        Public Sub New(driveName As String)
            If String.IsNullOrEmpty(driveName) Then
                Throw New ArgumentNullException("driveName")
            End If

            _name = driveName
            If _name.StartsWith(STR_PHYSICAL_DRIVE, StringComparison.Ordinal) Then
                ' The TryParse result is not checked, so a non-numeric suffix leaves _index at 0
                ' and Name becomes "0" while Win32Name keeps the original path.
                Integer.TryParse(_name.Substring(17), _index)
                _win32Name = _name
                _name = CStr(_index)
            End If
            ' Only a one-character bare name gets the prefix added, so "3" becomes
            ' "\\.\PHYSICALDRIVE3". A bare "12" leaves Win32Name empty.
            If Me.Name.Length = 1 Then
                _win32Name = STR_PHYSICAL_DRIVE & _name
            End If
            ' Get Size of the Drive (and details in registry)
            GetDriveSize()
        End Sub

#Region " Properties "
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Win32Name As String
            Get
                Return _win32Name
            End Get
        End Property

        Public ReadOnly Property TotalSize As Long
            Get
                Return _totalSize
            End Get
        End Property

        Public ReadOnly Property DriveType As DriveType
            Get
                Return _driveType
            End Get
        End Property

        Public ReadOnly Property InterfaceType As String
            Get
                Return Me._interfaceType
            End Get
        End Property
        Public ReadOnly Property PNPDeviceID As String
            Get
                Return Me._pnpDeviceID
            End Get
        End Property

        Public ReadOnly Property Vendor As String
            Get
                Return Me._vendor
            End Get
        End Property

        Public ReadOnly Property Product As String
            Get
                Return Me._product
            End Get
        End Property

        Public ReadOnly Property Revision As String
            Get
                Return Me._revision
            End Get
        End Property

        Public ReadOnly Property IsError As Boolean
            Get
                Return Me._isError
            End Get
        End Property

        Public ReadOnly Property IsVirtual As Boolean
            Get
                Return _isVirtual
            End Get
        End Property

        Public ReadOnly Property SerialNumber As String
            Get
                Return Me._serialNumber
            End Get
        End Property
#End Region

#Region " Collect Devices information "
        ''' <summary>
        ''' Gets collection of Physical Disk Drivers 
        ''' </summary>
        ''' <returns>Array of device names for each physical disk drive</returns>
        ''' <remarks>Each object instance could be used to access physical device (If device have at least one physical sector or have media inserted).<br/>
        ''' If System has no Physical Hard/removable disk drive, then an empty array is returned.</remarks>
        Public Shared Function GetDrives() As PhysicalDriveInfo()
            Dim deviceID As String
            Dim col As New List(Of String)

            ' NOTE: I assume that number off physical devices is less then 32, because each driver take a letter from A to Z.
            ' So 32 devices might be too much. But pleas consider that each non-removable disk drive could have two or more
            ' physical partitions (so there is a possibility that there are more than 32 device names available). 
            For i = 0 To 32 - 1
                ' Each probe has its own Try, so a missing or inaccessible index is skipped and
                ' the scan still reaches 31. Gaps, such as drives 0 and 2 present with 1 absent,
                ' do not stop it.
                Try
                    deviceID = STR_PHYSICAL_DRIVE & CStr(i)
                    Using ds As New DiskStream(deviceID)
                        ' A device that opens but reports length 0 is left out of the result.
                        If (ds.Length > 0) Then
                            col.Add(deviceID)
                        End If
                    End Using
                Catch
                    ' Ignore
                End Try
            Next

            ' Convert to array of PhysicalDriveInfo objects.
            Dim ret(col.Count - 1) As PhysicalDriveInfo
            ' Each constructor opens the device a second time. If that open fails, the instance is
            ' still returned, with IsError set.
            For i = 0 To col.Count - 1
                ret(i) = New PhysicalDriveInfo(col(i))
            Next

            ' With nothing found, the array was declared with an upper bound of -1, so it is empty
            ' rather than Nothing.
            Return ret
        End Function

        ''' <summary>
        ''' Retrieving device size (if any) for given device ID.
        ''' </summary>
        ''' <param name="deviceID">Physical Device ID for which Size should be retrieved.</param>
        ''' <returns>Size of the device on success or -1 if error occured.</returns>
        Public Shared Function GetLength(deviceID As String) As Long
            ' Any failure to open or measure the device is swallowed and reported as -1, which
            ' keeps it distinct from a zero-length device.
            Try
                Using ds As New DiskStream(deviceID)
                    Return ds.Length
                End Using
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Set drive size.
        ''' </summary>
        ''' <remarks>Error is indicated by IsError property.<br/>
        ''' Device details are loaded from registry when the size is retrieved.
        ''' </remarks>
        Private Sub GetDriveSize()
            ' On failure _totalSize stays 0 and the method returns early, so the string properties
            ' stay empty and DriveType stays Unknown.
            Try
                Using ds As New DiskStream(_win32Name)
                    _totalSize = ds.Length
                End Using
            Catch ex As Exception
                _isError = True
                Return
            End Try

            ' Registry details are read only after a successful open.
            LoadDeviceInfo()
        End Sub

        Private Sub LoadDeviceInfo()
            Dim deviceInfo As RegistryKey
            Dim m As Match
            Dim m1 As Match
            Dim m2 As Match
            Dim m3 As Match
            Dim vInfo As String
            Dim rInfo As String

            ' The key is opened read-only. The value named after Name, the drive index as text,
            ' supplies the PnP device ID.
            deviceInfo = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\disk\Enum", False)
            If (deviceInfo IsNot Nothing) Then
                If (deviceInfo.GetValue(_name) IsNot Nothing) Then
                    _pnpDeviceID = deviceInfo.GetValue(_name).ToString
                End If
                deviceInfo.Close()
            End If

            ' With no registry entry, every detail stays empty, IsVirtual stays False and the type
            ' is Unknown.
            If String.IsNullOrEmpty(_pnpDeviceID) Then
                _driveType = DriveType.Unknown
                Exit Sub
            End If
            ' Both checks run on the full ID, before it is cut down to its bus segment below.
            _isVirtual = IsVirtualDisk(_pnpDeviceID)
            _serialNumber = GetDriveSerialNumber(_pnpDeviceID)

            ' Splits "BUS\DEVICE\INSTANCE" into three groups. For example,
            ' "IDE\DiskFoo_Bar_1.0\5&1" gives interface "IDE", vInfo "DiskFoo_Bar_1.0" and rInfo
            ' "5&1".
            m = Regex.Match(_pnpDeviceID, "(\w+)\\(.*?)\\(.*)", RegexOptions.IgnoreCase)
            vInfo = String.Empty
            rInfo = String.Empty

            If (m.Success) Then
                _interfaceType = m.Groups(1).Value
                vInfo = m.Groups(2).Value
                rInfo = m.Groups(3).Value

                ' Captures the text after the first underscore of the second &-separated field.
                ' "Disk&Ven_Foo&Prod_Bar" gives vendor "Foo", and underscores then become spaces.
                m1 = Regex.Match(vInfo, "[^& ]+&[^&]+?_([^&]+)", RegexOptions.IgnoreCase)
                If (m1.Success) Then
                    _vendor = m1.Groups(1).Value.Replace("_"c, " "c)
                End If

                ' Needs an ampersand followed by a space, then word_digits. "& Model_12" yields
                ' "Model 12", and without the space Product stays empty.
                m2 = Regex.Match(vInfo, "& (\w+_\d+)", RegexOptions.IgnoreCase)
                If (m2.Success) Then
                    _product = m2.Groups(1).Value.Replace("_"c, " "c)
                End If

                ' Uses the same "& " anchor as the product match, so the same input can also set
                ' Revision to "Model 12".
                m3 = Regex.Match(vInfo, "& ([^&]+)", RegexOptions.IgnoreCase)
                If (m3.Success) Then
                    _revision = m3.Groups(1).Value.Replace("_"c, " "c)
                End If
            End If

            ' When the pattern matches, the stored ID becomes just the bus segment, such as "IDE".
            ' Otherwise it is left unchanged.
            _pnpDeviceID = Regex.Replace(_pnpDeviceID, "(\w+)\\(.*?)\\(.*)", "$1")

            ' If the split above failed, _interfaceType is empty and the Case Else branch sets
            ' Unknown.
            Select Case _interfaceType.ToUpperInvariant
                Case "IDE"
                    _driveType = DriveType.Fixed
                    ' For IDE, the device segment is split on underscores with empty parts
                    ' dropped, and the part count overrides any regex-derived product and
                    ' revision. "DiskFoo_Bar_1.0" has three parts, so it gives product "Bar" and
                    ' revision "1.0". With more than three parts the first and last are used, and
                    ' with zero parts the earlier values remain.
                    If Not String.IsNullOrEmpty(vInfo) Then
                        Dim s() As Char = New Char() {"_"c}
                        Dim pl As New List(Of String)
                        pl.AddRange(vInfo.Split(s, StringSplitOptions.RemoveEmptyEntries))
                        Select Case pl.Count
                            Case 1
                                _product = pl(0)

                            Case 2
                                _product = pl(0)
                                _revision = pl(1)

                            Case 3
                                _product = pl(1)
                                _revision = pl(2)

                            Case Is > 3
                                _product = pl(0)
                                _revision = pl(pl.Count - 1)
                        End Select
                        If Not String.IsNullOrEmpty(rInfo) Then
                            Dim rs() As Char = New Char() {"&"c}
                            Dim ial As New List(Of String)
                            ial.AddRange(rInfo.Split(rs, StringSplitOptions.RemoveEmptyEntries))
                        End If
                    End If

                Case "SCSI" ' On some Windows6
                    _driveType = DriveType.Fixed

                ' USB storage is reported with the interface name "USB" and the type Removable.
                Case "USBSTOR"
                    _interfaceType = "USB"
                    _driveType = DriveType.Removable

                ' PCMCIA forces IsVirtual True and replaces any parsed vendor with a fixed label.
                Case "PCMCIA"
                    _driveType = DriveType.Fixed
                    _isVirtual = True
                    _vendor = "PCMCIA devices"

                Case Else
                    _driveType = DriveType.Unknown
            End Select

            Return
        End Sub

        ''' <summary>
        ''' A case-insensitive substring test, so any of these bus names anywhere in the ID counts.
        ''' </summary>
        Private Function IsVirtualDisk(pnpDeviceID As String) As Boolean
            pnpDeviceID = pnpDeviceID.ToLowerInvariant
            If (pnpDeviceID.Contains("usbstor")) Then
                Return True
            End If
            If (pnpDeviceID.Contains("pcmcia")) Then
                Return True
            End If
            If (pnpDeviceID.Contains("firewire")) Then
                Return True
            End If
            If (pnpDeviceID.Contains("ieee1394")) Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Takes the segment after the last backslash, which must sit beyond index 3. No backslash,
        ''' an empty segment or one containing "&amp;" yields an empty string. Otherwise the segment
        ''' goes through the BitConverter helpers imported from SourceUtils, with 1252 passed to
        ''' ToAnsiString, and is trimmed. Any exception there also yields an empty string.
        ''' </summary>
        Private Function GetDriveSerialNumber(pnpDeviceID As String) As String
            Dim serialPart As String = String.Empty
            Dim result As String = String.Empty
            Dim serialPartIndex As Integer = pnpDeviceID.LastIndexOf("\")
            If serialPartIndex > 3 Then
                serialPart = pnpDeviceID.Substring(serialPartIndex + 1)
            End If
            If String.IsNullOrEmpty(serialPart) Then
                Return String.Empty
            End If
            If serialPart.Contains("&") Then
                Return String.Empty
            End If
            Try
                result = BitConverter.ToAnsiString(BitConverter.ToByteArray(serialPart), 1252).Trim
            Catch
                Return String.Empty
            End Try
            Return result
        End Function
#End Region
    End Class
End Namespace
