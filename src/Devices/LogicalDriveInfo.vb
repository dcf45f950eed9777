Option Strict On
Option Explicit On

Imports System.IO

Namespace Devices
    ''' <summary>
    ''' Wraps a DriveInfo together with a device ID of the form "C:\".
    ''' </summary>
    Public Class LogicalDriveInfo
        Private Const STR_DEVICE_ID As String = "{0}:\"

        Public Sub New(di As DriveInfo)
            _driveInfo = di
            ' Only the first character of the name is used, so "C:\" and "C:" give the same ID.
            _deviceID = String.Format(STR_DEVICE_ID, di.Name(0))
        End Sub

        Public Sub New(driveName As String)
            Dim driveLetter As Char

            If String.IsNullOrEmpty(driveName) Then
                Throw New ArgumentNullException("driveName")
            Else
                ' A "\\.\C:" path keeps only the letter after the prefix. A string that is just
                ' "\\.\" makes Substring throw.
                If driveName.StartsWith("\\.\") Then
                    ' Format "\\.\C:"
                    driveName = driveName.Substring(4, 1)
                Else
                    driveName = driveName.Substring(0, 1)
                End If

                driveLetter = driveName(0)

                ' Lower-case letters are accepted and kept as given, so "d" yields the ID "d:\".
                If ((driveLetter < "A"c OrElse driveLetter > "Z"c) AndAlso _
                    (driveLetter < "a"c OrElse driveLetter > "z"c)) Then
                    Throw New ArgumentException("You must provide valid logical drive letter in range [A..Z].")
                End If
            End If

            ' The letter is not checked against existing drives here.
            _driveInfo = New DriveInfo(driveName)
            _deviceID = String.Format(STR_DEVICE_ID, driveLetter)
        End Sub

#Region " Properties "
        ''' <summary>
        ''' Underlying DriveInfo object.
        ''' </summary>
        ''' <value>DriveInfo object instance.</value>
        ''' <returns>DriveInfo object related to this logical drive.</returns>
        Public ReadOnly Property DriveInfo As DriveInfo
            Get
                Return Me._driveInfo
            End Get
        End Property
        Private _driveInfo As DriveInfo

        ''' <summary>
        ''' Device name. For the local system it is formatted as "C:\"
        ''' </summary>
        ''' <value>Device ID by which this logical drive could be identified on system.</value>
        ''' <returns>Device ID (Drive letter formatted as "C:\"</returns>
        Public ReadOnly Property DeviceID As String
            Get
                Return _deviceID
            End Get
        End Property
        Private _deviceID As String
#End Region

#Region " Collect Devices information "
        ''' <summary>
        ''' Gets List of LogicalDriveInfo objects representing Logical Drives on this system.
        ''' </summary>
        ''' <returns>Empty List or populated List of LogicalDriveInfo objects.</returns>
        Public Shared Function GetDrives() As List(Of LogicalDriveInfo)
            Dim col As New List(Of LogicalDriveInfo)

            For Each drive As DriveInfo In IO.DriveInfo.GetDrives
                ' Network drives and drives that are not ready are skipped, so the list can be
                ' empty.
                If (drive.DriveType <> DriveType.Network AndAlso _
                    drive.IsReady) Then
                    col.Add(New LogicalDriveInfo(drive))
                End If
            Next
            Return col
        End Function
#End Region

#Region " Overrides "
        Public Overrides Function ToString() As String
            ' Delegates to DriveInfo, whose ToString returns the drive name.
            Return DriveInfo.ToString
        End Function
#End Region
    End Class
End Namespace
