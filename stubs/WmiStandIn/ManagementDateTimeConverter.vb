' STAND-IN, not WMI: stands for System.Management.ManagementDateTimeConverter, as far as ToDateTime,
' which Win32Devices calls on the DMTF datetime text that WMI gives.
Imports System.Globalization

Namespace System.Management
    Public NotInheritable Class ManagementDateTimeConverter
        ''' <summary>
        ''' DMTF text "yyyyMMddHHmmss.ffffff" and a signed offset from UTC in minutes, for example
        ''' "20230115103000.000000+060", as the local time of the same instant.
        ''' </summary>
        Public Shared Function ToDateTime(dmtfDate As String) As DateTime
            If dmtfDate Is Nothing OrElse dmtfDate.Length <> 25 Then Throw New ArgumentOutOfRangeException(NameOf(dmtfDate))
            Dim local = DateTime.ParseExact(dmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture)
            Dim offset = TimeSpan.FromMinutes(Integer.Parse(dmtfDate.Substring(21), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture))
            Return New DateTimeOffset(local, offset).LocalDateTime
        End Function
    End Class
End Namespace
