' Date helpers: reading the current time from an NTP server over UDP, converting to Unix seconds,
' and testing for DateTime.MinValue. GetNetworkTime returns MinValue whenever it can't get a time,
' and IsEmpty is the matching test for that result.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

Namespace Extensions

    <HideModuleName()> _
Public Module DateTimeExtension

        ''' <summary>
        ''' GetNetworkTime
        ''' </summary>
        ''' <param name="value"></param>
        ''' <param name="ntpHost">The host address (eg. "time.nist.gov")</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Extension()>
        Public Function GetNetworkTime(value As Date, ntpHost As String) As Date

            ' __ Parameter Validation

            If String.IsNullOrEmpty(ntpHost) Then
                Return DateTime.MinValue
            End If

            ' __ Variable Initialization

            Dim networkTime As Date = DateTime.MinValue
            ' NTP packets are 48 bytes. The same buffer is sent as the request and is then
            ' overwritten by the reply.
            Dim socketData() As Byte

            ' __ Encoding

            socketData = New Byte(47) {}

            socketData(0) = 27

            Try

                ' __ Get IP address

                Dim ipAddress As IPAddress()
                Dim ipEndPoint As IPEndPoint

                ' Only the first address the DNS lookup returns is tried, on NTP port 123. The
                ' socket is IPv4, and any failure here or below, such as a lookup error or a
                ' timeout, falls into the Catch and gives MinValue.
                ipAddress = Dns.GetHostEntry(ntpHost).AddressList

                ipEndPoint = New IPEndPoint(ipAddress(0), 123)

                Using socket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

                    ' __ Socket operations

                    socket.Connect(ipEndPoint)
                    ' A lost or missing reply ends in an exception after 3 seconds, not a wait with
                    ' no end.
                    socket.ReceiveTimeout = 3000
                    socket.Send(socketData)
                    socket.Receive(socketData)
                    socket.Close()

                End Using

                ' __ Decoding

                If Not socketData.IsNullOrEmpty Then
                    ' Bytes 40 to 43 of the reply hold the whole seconds of the transmit
                    ' timestamp, sent big-endian. They are swapped into the machine's order before
                    ' DateConverter.FromNetworkTime turns them into a Date.
                    networkTime = DateConverter.FromNetworkTime(BitConverter.SwapEndian(System.BitConverter.ToUInt32(socketData, 40)))
                End If

            Catch

                Return networkTime

            End Try

            Return networkTime

        End Function

        ''' <summary>
        ''' Whole seconds since 1970-01-01, taking value as it is with no conversion to UTC. CLng
        ''' rounds fractional seconds to the nearest whole. Example: 1970-01-02 00:00 gives 86400,
        ''' and dates before 1970 give negative numbers. Any exception gives 0.
        ''' </summary>
        <Extension()>
        Public Function ToUnix(value As DateTime) As Long

            Dim epoch As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
            Dim result As Long = 0

            Try
                Dim timeSpan As TimeSpan = value - epoch
                result = CLng(timeSpan.TotalSeconds)
            Catch

                ' __ Exception eaten

            End Try

            Return result

        End Function

        <Extension()>
        Public Function IsEmpty(value As Date) As Boolean
            Return value = DateTime.MinValue
        End Function

    End Module

End Namespace
