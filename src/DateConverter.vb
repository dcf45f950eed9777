''' <summary>
''' Shared conversions between Date and numeric timestamps. The From methods build results on epochs
''' of Kind Unspecified, even where the source is UTC, so callers apply any zone themselves. Most of
''' them treat 0 as no date and return Date.MinValue, clamp values past year 9999 to DateMaximum,
''' and turn any other failure into Date.MinValue. The To methods subtract a fixed epoch and return
''' 0 when conversion fails.
''' </summary>
Public Class DateConverter

#Region " IO Standard Date Formats "

    ' Accurate ISO-8601 format
    Public Const ISO8601PreciseWithTimeZone As String = "yyyy'-'MM'-'dd HH':'mm':'ss'.'fffffff K"

    ' This is the best format to use when reading / writing date/time values
    Public Const ISO8601Precise As String = "yyyy'-'MM'-'dd HH':'mm':'ss'.'fffffff"

    ' Used when ISO-8601 dates are from sources outside of IO control
    Public Const ISO8601ExtendedPattern As String = "yyyy'-'MM'-'dd HH':'mm':'ss'.'fff"

    ' Only used for ISO-8601 datetime values with 0 milliseconds
    ' This is the common pattern found in other C# / VB.NET applications
    ' Warning: this loses the milliseconds value during the Parse step
    ' If this value is used, then the original string value needs to be
    ' preserved - do NOT attempt to convert the loaded value back to a 
    ' string in ISO format
    Public Const ISO8601Pattern As String = "yyyy'-'MM'-'dd HH':'mm':'ss"

    ' Only used for ISO-8601 date values
    ' Warning: this loses the time value during the Parse step
    ' If this value is used, then the original string value needs to be
    ' preserved - do NOT attempt to convert the loaded value back to a 
    ' string in ISO format
    Public Const ISO8601PatternDateOnly As String = "yyyy'-'MM'-'dd"

    ' Used when reading RDF files
    Public Const RoundTripFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffK"
#End Region

#Region " Date Constants "

    ' ======================================================================
    ' Note: DateEmpty when used with VB.NET is considered Nothing
    Public Const DateEmpty As Date = Nothing

    ''' <summary>
    ''' This whole-second cap is what the From methods clamp to. It ends at 23:59:59.0000000, so it
    ''' is 9,999,999 ticks earlier than Date.MaxValue and never equals it.
    ''' </summary>
    Public Shared ReadOnly DateMaximum As Date = New Date(9999, 12, 31, 23, 59, 59, DateTimeKind.Unspecified)

#End Region

#Region " Specialized Date Conversion Methods "

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a birthdate (i.e. no time)
    ''' value used in Microsoft Passport.
    ''' </summary>
    ''' <param name="ticks">The birthdate as a date value stored as unsigned 64-bit integer</param>
    ''' <returns>Thursday, December 25, 1966 11:20:00 PM</returns>
    Public Shared Function FromBirthdate(ticks As Long) As Date

        ' ============================================================
        ' Based upon information in: http:'msdn2.microsoft.com/en-us/library/aa529850(VS.70).aspx

        ' Check for 0 
        If (ticks = 0) OrElse (ticks < -620403816000000000L) Then Return Date.MinValue
        ' The lower bound is minus the epoch's own tick count, 620,403,816,000,000,000, so
        ' anything smaller would fall before year 1. The upper bound plus that count is
        ' 3,155,378,975,990,000,000, the ticks of DateMaximum. With both checks AddTicks stays in
        ' range and the Catch is only a backstop.
        If ticks > 2534975159990000000L Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value
        Dim epoch As Date = New Date(1966, 12, 25, 23, 20, 0)

        Dim result As Date
        Try
            result = epoch.AddTicks(ticks)
        Catch
            Return Date.MinValue
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Windows File Time (FILETIME), which
    ''' stores the number of 100-nanosecond intervals since midnight January 1, 1601
    ''' </summary>
    ''' <param name="ticks">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromFiletime(ticks As Long) As Date

        ' ============================================================
        ' Based upon information in: http://msdn2.microsoft.com/en-us/library/ms724284.aspx
        ' These dates are stored in GMT (UTC)

        ' Check for 0 
        ' FILETIME max value = UTC  9/14/30828 2:48:05 AM (Friday, 14-Sep-30828 2:48:05 GMT)
        If (ticks = 0) OrElse (ticks < -504911232000000000L) Then Return Date.MinValue
        ' Same scheme with the 1601 epoch: 504,911,232,000,000,000 ticks lie before it, and the
        ' upper bound plus those ticks again equals DateMaximum. FILETIME values past year 9999
        ' therefore clamp to DateMaximum.
        If ticks > 2650467743990000000L Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value
        ' These values are assumed to be GMT / UTC
        Dim epoch As Date = New Date(1601, 1, 1, 0, 0, 0)

        Dim result As Date
        Try
            result = epoch.AddTicks(ticks)
        Catch
            Return Date.MinValue
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses two 32-bit integers that combine to create a Windows File Time (FILETIME), which
    ''' stores the number of 100-nanosecond intervals since midnight January 1, 1601
    ''' </summary>
    Public Shared Function FromFiletime(lowValue As Integer, highValue As Integer) As Date
        ' highValue is widened to Long before shifting, because shifting a 32-bit Integer by 32 in
        ' VB masks the count to 0 and would leave the value unshifted. lowValue is taken unsigned.
        Return FromFiletime((CType(highValue, Long) << 32) + (lowValue And &HFFFFFFFFL))
    End Function

    ' This overload handles data from BinaryReader
    Public Shared Function FromFiletime(lowValue As UInt32, highValue As UInt32) As Date
        ' Both words are widened to Long before they are combined. A high word of &H80000000 or
        ' more makes the Long negative and far below the lower bound, so FromFiletime returns
        ' Date.MinValue for it.
        Return FromFiletime((CType(highValue, Long) << 32) + lowValue)
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Windows File Time (FILETIME), which
    ''' stores the number of 100-nanosecond intervals since midnight January 1, 1601
    ''' </summary>
    ''' <param name="ticks">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromFiletime(ticks As ULong) As Date

        ' ============================================================
        ' Based upon information in: http://msdn2.microsoft.com/en-us/library/ms724284.aspx
        ' These dates are stored in GMT (UTC)

        ' Check for 0 
        Dim filetimeMaximum As Long = 2650467743990000000L
        ' A ULong cannot be negative, so only zero and the upper bound need checking. The
        ' comparison with the Long bound is done in a wider type, and a value past the bound never
        ' reaches CLng, which therefore cannot overflow.
        If (ticks = 0) Then Return Date.MinValue
        If ticks > filetimeMaximum Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value
        Dim epoch As Date = New Date(1601, 1, 1, 0, 0, 0)

        Dim result As Date
        Try
            result = epoch.AddTicks(CLng(ticks))
        Catch
            Return Date.MinValue
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Google Time value, which
    ''' stores the number of centiseconds since midnight 1/1/1601
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTime(value As Long) As Date

        ' ============================================================
        ' Based upon information in: http://code.google.com/p/subtitleeditor/source/browse/trunk/src/domain/Support/GoogleTime.java?spec=svn2905&r=2905

        ' Check for 0 
        If (value = 0) OrElse (value < -50491123200000000L) Then Return Date.MinValue
        ' These bounds are the FILETIME bounds divided by 10, so the multiply by 10 below cannot
        ' overflow. One unit here is 10 ticks, one microsecond: 1,000,000 becomes 10,000,000
        ' ticks, one second after 1601-01-01.
        If value > 265046774399000000L Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value
        ' Assume these are also GMT

        Dim googleEpoch As Date
        Try
            googleEpoch = FromFiletime(value * 10)
        Catch ex As OverflowException
            googleEpoch = Date.MinValue
        End Try
        Return googleEpoch
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Google Time value, which
    ''' stores the number of centiseconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTime(value As ULong) As Date

        ' ============================================================
        ' based upon information in: http://code.google.com/p/subtitleeditor/source/browse/trunk/src/domain/Support/GoogleTime.java?spec=svn2905&r=2905

        ' Check for 0 
        Dim googleMaximum As Long = 265046774399000000L
        ' After these checks value is at most googleMaximum, so value * 10 and ToInt64 both stay
        ' within the Long range.
        If (value = 0) Then Return Date.MinValue
        If value > googleMaximum Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value

        Dim googleEpoch As Date
        Try
            googleEpoch = FromFiletime(System.Convert.ToInt64(value * 10))
        Catch ex As OverflowException
            googleEpoch = Date.MinValue
        End Try
        Return googleEpoch

    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a Google Time value, which
    ''' in this overload returns seconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">The time value stored as signed 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTimeSeconds(value As Long) As Date

        Dim rawSeconds As Long
        Try
            ' With VB's default integer overflow checking, a product beyond the Long range throws
            ' and lands in the Catch. The factor turns seconds into the microsecond units
            ' FromGoogleTime reads: 1 becomes 1,000,000 units, which is 10,000,000 ticks, one
            ' second.
            rawSeconds = value * 1000000

        Catch ex As Exception
            Return Date.MinValue

        End Try

        ' FromGoogleTime applies its own zero and range checks, so 0 here also returns
        ' Date.MinValue.
        Return FromGoogleTime(rawSeconds)
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Google Time value, which
    ''' in this overload returns seconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTimeSeconds(value As ULong) As Date

        Dim rawSeconds As ULong
        Try
            ' As in the Long overload, a product past the ULong range throws and lands in the
            ' Catch.
            rawSeconds = value * 1000000UL

        Catch ex As Exception
            Return Date.MinValue

        End Try

        Return FromGoogleTime(rawSeconds)
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Google Time value, which
    ''' in this overload returns milliseconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTimeMilliseconds(value As Long) As Date

        Dim rawMicroseconds As Long
        Try
            ' The factor turns milliseconds into the microsecond units FromGoogleTime reads: 1
            ' becomes 1,000 units, which is 10,000 ticks, one millisecond. An overflowing product
            ' lands in the Catch.
            rawMicroseconds = value * 1000

        Catch ex As Exception
            Return Date.MinValue

        End Try

        Return FromGoogleTime(rawMicroseconds)
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Google Time value, which
    ''' in this overload returns milliseconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTimeMilliseconds(value As ULong) As Date

        Dim rawMicroseconds As ULong
        Try
            ' As in the Long overload, a product past the ULong range throws and lands in the
            ' Catch.
            rawMicroseconds = value * 1000UL

        Catch ex As Exception
            Return Date.MinValue

        End Try

        Return FromGoogleTime(rawMicroseconds)
    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a Google Time value, which
    ''' in this overload returns microseconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">The time value stored as signed 64-bit integer</param>
    ''' <returns>Monday, January 01, 1601 0:00:00</returns>
    Public Shared Function FromGoogleTimeMicroseconds(value As Long) As Date

        Dim epoch As New Date(1601, 1, 1, 0, 0, 0)

        Try
            ' Unlike FromGoogleTime, zero is not treated as empty here: 0 returns 1601-01-01
            ' 00:00:00. Overflow in the multiply and results outside the Date range both land in
            ' the Catch.
            Return epoch.AddTicks(value * 10)
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Gregorian calendar date value, which
    ''' stores the number of 100-nanosecond intervals since midnight October 15, 1582
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Friday, October 15, 1582</returns>
    Public Shared Function FromGregorianTime(value As Long) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Ticks_(date_and_time)
        ' These dates are stored in GMT (UTC)

        ' Check for 0 
        If (value = 0) OrElse (value < -499163040000000000L) Then Return Date.MinValue
        ' The lower bound is minus the ticks from year 1 to 1582-10-15, and the upper bound plus
        ' those ticks is the tick count of DateMaximum, so AddTicks stays in range.
        If value > 2656215935990000000L Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value
        ' Negative values mean times before 10/15/1582

        Dim epoch As Date = New Date(1582, 10, 15, 0, 0, 0)

        Dim result As Date
        Try
            result = epoch.AddTicks(value)
        Catch
            Return Date.MinValue
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Gregorian calendar date value, which
    ''' stores the number of 100-nanosecond intervals since midnight October 15, 1582
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Friday, October 15, 1582</returns>
    Public Shared Function FromGregorianTime(value As ULong) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Ticks_(date_and_time)
        ' These dates are stored in GMT (UTC)

        ' Check for 0 
        ' Gregorian max value = UTC December 31, 9999 11:59:59 PM (Monday, December 31, 9999 23:59:59 GMT)
        Dim gregorianMaximum As Long = 2656215935990000000L
        If (value = 0) Then Return Date.MinValue
        If value > gregorianMaximum Then Return DateMaximum

        ' Perform conversion from ticks to actual .NET DateTime value
        Dim epoch As Date = New Date(1582, 10, 15, 0, 0, 0)

        Dim result As Date
        Try
            result = epoch.AddTicks(CLng(value))
        Catch
            Return Date.MinValue
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Parses a double precision floating point number as a Macintosh Absolute Time, which
    ''' stores the number of seconds since midnight January 1, 2001.
    ''' </summary>
    ''' <param name="seconds">The time value stored as double</param>
    ''' <returns>Monday, January 01, 2001 0:00:00</returns>
    Public Shared Function FromMacAbsolute(seconds As Double) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Mac_OS_Classic#Epoch_changes
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and handle range offset properly
        If (seconds = 0) OrElse (seconds < -63113904000) Then Return Date.MinValue
        ' Bounds are in seconds: -63,113,904,000 is the span from year 1 to 2001, and
        ' 252,423,993,599 + 63,113,904,000 = 315,537,897,599, the seconds of DateMaximum. NaN
        ' fails every comparison here, reaches AddSeconds, which throws, and the Catch returns
        ' Date.MinValue.
        If (seconds > 252423993599) Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As New Date(2001, 1, 1, 0, 0, 0)

        Try
            ' On .NET Framework AddSeconds rounds fractional seconds to whole milliseconds, so
            ' finer fractions are lost.
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a MacOS date value, which
    ''' stores the number of seconds between January 1, 1904 to Feb. 5, 2040. Seconds before
    ''' the epoch are stored as unsigned numbers (big-endian, twos-compliment format).
    ''' </summary>
    ''' <param name="seconds">The time value stored as signed 64-bit integer</param>
    ''' <returns>Friday, January 01, 1904 12:00:00 AM</returns>
    Public Shared Function FromMacOS(seconds As Long) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Classic_Mac_OS#Epoch_changes
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and handle negatives properly
        If (seconds = 0) OrElse (seconds < -60052752000) Then Return Date.MinValue
        ' -60,052,752,000 is the span in seconds from year 1 to 1904; 255,485,145,599 plus that
        ' span is again 315,537,897,599, the seconds of DateMaximum.
        If seconds > 255485145599 Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1904, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a MacOS date value, which
    ''' stores the number of seconds between January 1, 1904 to Feb. 5, 2040.
    ''' </summary>
    ''' <param name="seconds">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Friday, January 01, 1904 12:00:00 AM</returns>
    Public Shared Function FromMacOS(seconds As ULong) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Classic_Mac_OS#Epoch_changes
        ' These dates are stored in GMT (UTC)

        ' Check for 0 
        Dim macOSMaximum As Long = 255485145599L
        If (seconds = 0) Then Return Date.MinValue
        ' After this check the value fits a Double exactly, so CDbl below loses nothing.
        If seconds > macOSMaximum Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1904, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(CDbl(seconds))
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a double precision floating point number as a MacOS date value, which
    ''' stores the number of seconds between January 1, 1904 to Feb. 5, 2040.
    ''' </summary>
    ''' <param name="seconds">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Friday, January 01, 1904 12:00:00 AM</returns>
    Public Shared Function FromMacOS(seconds As Double) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Classic_Mac_OS#Epoch_changes
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and handle negatives properly
        If (seconds = 0) OrElse (seconds < -60052752000) Then Return Date.MinValue
        ' NaN passes these checks and is caught when AddSeconds throws.
        If seconds > 255485145599 Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1904, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a 16-bit .NET module date value, which
    ''' stores the number of days between January 1, 2000 to September 26, 2079.
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 16-bit integer</param>
    ''' <returns>Saturday, January 01, 2000 12:00:00 AM</returns>
    Public Shared Function FromModuleDate(value As UShort) As Date

        ' Check for 0 
        If (value = 0) Then Return Date.MinValue

        ' Perform conversion from days to actual .NET DateTime value
        Dim epoch As Date = New Date(2000, 1, 1)

        Try
            ' A UShort reaches at most 65,535 days after 2000-01-01, which is still inside the
            ' Date range, so AddDays does not throw here.
            Return epoch.AddDays(value)
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses an unsigned 32-bit integer value as a Microsoft Disk Operating System (MS-DOS) time value that 
    ''' stores the date as a 7-bit year (year offset from 1980), 4-bit month, and 5-bit day in bits 15-25. 
    ''' The second 16-bit quantity stores the time with with the low 5 bits (least significant) stores 
    ''' seconds / 2 (i.e. only even seconds are stored), the 6 bits above that stores minutes, and the 
    ''' remaining 5 bits store the hour value
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 32-bit integer</param>
    ''' <returns>Tuesday, January 01, 1980 12:00:00 AM</returns>
    Public Shared Function FromMsDos(value As UInt32) As Date

        ' ============================================================
        ' Based upon information in: http://msdn2.microsoft.com/en-us/library/aa298847(VS.60).aspx
        ' These dates are stored in local time =================

        ' Check for 0
        If (value = 0UI) Then Return Date.MinValue

        ' Compute year component (offset from 1980)
        Dim year1980 As Integer = CType((value And &HFE000000UI) >> 25, Integer) + 1980

        ' Compute month component (same for FAT and NTFS)
        Dim month As Integer = CType((value And &H1E00000UI) >> 21, Integer)

        ' Compute day component (same for FAT and NTFS)
        Dim day As Integer = CType((value And &H1F0000UI) >> 16, Integer)

        ' Compute hour  (same for FAT and NTFS)
        Dim hour As Integer = CType((value And &HF800UI) >> 11, Integer)

        ' Compute minutes  (same for FAT and NTFS)
        Dim minutes As Integer = CType((value And &H7E0UI) >> 5, Integer)

        ' Compute seconds  (same for FAT and NTFS)
        Dim seconds As Integer = CType((value And &H1FUI) * 2, Integer)

        ' Validate numbers, then create and return date
        Dim result As Date = Date.MinValue
        ' The year always falls between 1980 and 2107 from its 7 bits, so only the other fields
        ' can be invalid: month 0 or 13 to 15, hour 24 to 31, minutes 60 to 63, doubled seconds 60
        ' to 62, or a day past the month's end. Any of these gives Date.MinValue instead of an
        ' exception. Example: &H210000 decodes to 1980-01-01 00:00:00.
        If CheckDateParts(year1980, month, day, hour, minutes, seconds) Then
            result = New Date(year1980, month, day, hour, minutes, seconds)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Parses an unsigned 32-bit integer value as a Windows Disk Operating System (MS-DOS) time value that 
    ''' stores the date as a 7-bit year (year offset from 1980), 4-bit month, and 5-bit day in bits 9-15. 
    ''' The second 16-bit quantity stores the time with with the low 5 bits (least significant) stores 
    ''' seconds / 2 (i.e. only even seconds are stored), the 6 bits above that stores minutes, and the 
    ''' remaining 5 bits store the hour value
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 32-bit integer</param>
    ''' <returns>Tuesday, January 01, 1980 12:00:00 AM</returns>
    Public Shared Function FromWinDos(value As UInt32) As Date

        ' ============================================================
        ' Based upon information in: http://msdn2.microsoft.com/en-us/library/aa298847(VS.60).aspx
        ' These dates are stored in local time =================

        ' Check for 0
        If (value = 0UI) Then Return Date.MinValue

        ' Compute year component (offset from 1980)
        Dim year1980 As Integer = CType((value And &HFE00UI) >> 9, Integer) + 1980

        ' Compute month component (same for FAT and NTFS)
        Dim month As Integer = CType((value And &H1E0UI) >> 5, Integer)

        ' Compute day component (same for FAT and NTFS)
        Dim day As Integer = CType((value And &H1FUI), Integer)

        ' Compute hour  (same for FAT and NTFS)
        Dim hour As Integer = CType((value And &HF8000000UI) >> 27, Integer)

        ' Compute minutes  (same for FAT and NTFS)
        Dim minutes As Integer = CType((value And &H7E00000UI) >> 21, Integer)

        ' Compute seconds  (same for FAT and NTFS)
        Dim seconds As Integer = CType((value And &H1F0000UI) >> 16, Integer) * 2

        ' Validate numbers, then create and return date
        Dim result As Date = Date.MinValue
        ' In this layout the date is in the low 16 bits and the time in the high 16. Example: &H21
        ' decodes to 1980-01-01 00:00:00. Invalid fields give Date.MinValue, as in FromMsDos.
        If CheckDateParts(year1980, month, day, hour, minutes, seconds) Then
            result = New Date(year1980, month, day, hour, minutes, seconds)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Parses an unsigned 32-bit integer value as a Windows Disk Operating System (MS-DOS) time value that 
    ''' stores the date as a 7-bit year (year offset from 1980), 4-bit month, and 5-bit day in bits 9-15. 
    ''' The second 16-bit quantity stores the time with with the low 5 bits (least significant) stores 
    ''' seconds / 2 (i.e. only even seconds are stored), the 6 bits above that stores minutes, and the 
    ''' remaining 5 bits store the hour value
    ''' </summary>
    ''' <param name="value">The time value stored as unsigned 32-bit integer formatted in big-endian style</param>
    ''' <returns>Tuesday, January 01, 1980 12:00:00 AM</returns>
    Public Shared Function FromWinDosBE(value As UInt32) As Date

        ' In PE files (EXE, DLL, etc.) Win Dos date values are encoded in big-endian format
        ' To decode, we will convert value into a 4-byte array, reverse the 16-bit words, 
        ' then re-construct and pass the UInt32 to the FromWinDos function above
        Dim bytes() As Byte = System.BitConverter.GetBytes(value)
        ' Swaps the two bytes inside each 16-bit half and leaves the halves where they are.
        ' GetBytes and ToUInt32 use the same byte order, so the swap gives the same result on
        ' either endianness. Example: &H2100 becomes &H21, which FromWinDos reads as 1980-01-01
        ' 00:00:00.
        Dim newByteArr() As Byte = {bytes(1), bytes(0), bytes(3), bytes(2)}
        Dim newValue As UInt32 = System.BitConverter.ToUInt32(newByteArr, 0)

        Return FromWinDos(newValue)
    End Function

    ''' <summary>
    ''' Parses a signed 32-bit integer value as a Unix time value, which in this 
    ''' overload returns the time in seconds since midnight 1/1/1970. This Linux 32-bit 
    ''' time value is also known as the Year 2038 issue, because in January 2038 
    ''' the 32nd bit will be set to "1", making the time negative.
    ''' </summary>
    ''' <param name="seconds">The time value stored as signed 32-bit integer</param>
    ''' <returns>12/13/1901 8:45:52 PM</returns>
    Public Shared Function FromUnixSeconds(seconds As Integer) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (seconds = 0) OrElse (seconds < -62135596800L) Then Return Date.MinValue
        ' An Integer spans -2,147,483,648 to 2,147,483,647 seconds, 1901-12-13 20:45:52 to
        ' 2038-01-19 03:14:07, all inside the Date range.
        If seconds > 253402300799L Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses an unsigned 32-bit integer value as a Unix time value, which in this 
    ''' overload returns the time in seconds since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="seconds">The time value stored as unsigned 32-bit integer</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixSeconds(seconds As UInt32) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (seconds = 0) Then Return Date.MinValue
        ' A UInt32 reaches at most 4,294,967,295 seconds, which is 2106-02-07 06:28:15.
        If seconds > 253402300799L Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a Unix time value, which in this 
    ''' overload returns the time in seconds since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="seconds">The time value stored as signed 64-bit integer</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixSeconds(seconds As Long) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (seconds = 0) OrElse (seconds < -62135596800L) Then Return Date.MinValue
        ' -62,135,596,800 is the span in seconds from year 1 to 1970, and 253,402,300,799 is the
        ' span from 1970 to DateMaximum, so AddSeconds stays in range.
        If seconds > 253402300799L Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses an unsigned 64-bit integer value as a Unix time value, which in this 
    ''' overload returns the time in seconds since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="seconds">The time value stored as unsigned 64-bit integer</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixSeconds(seconds As ULong) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (seconds = 0) Then Return Date.MinValue
        ' After this check the value converts exactly to the Double that AddSeconds takes.
        If seconds > 253402300799L Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a double precision number as a Unix time value, which in this example 
    ''' returns the time in seconds since midnight 1/1/1970.
    ''' This overload assumes that the seconds parameter can be passed as a double.
    ''' </summary>
    ''' <param name="seconds">The time value stored as double</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixSeconds(seconds As Double) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (seconds = 0) OrElse (seconds < -62135596800) Then Return Date.MinValue
        ' NaN passes these checks and is caught when AddSeconds throws. On .NET Framework
        ' fractions are rounded to whole milliseconds.
        If seconds > 253402300799 Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a Unix time value, which in this 
    ''' overload returns the number of microseconds since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">The time value stored as signed 64-bit integer</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixMicroSeconds(value As Long) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (value = 0) OrElse (value < -62135596800000000L) Then Return Date.MinValue
        ' These bounds are the seconds bounds times 1,000,000, so value * 10 below stays within
        ' the Long range.
        If value > 253402300799000000L Then Return DateMaximum

        ' Perform conversion from microseconds (millionths of a second) 
        ' to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Dim ticks As Long = value * 10
            Return epoch.AddTicks(ticks)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a Unix time value, which in this 
    ''' overload returns the number of milliseconds (one-thousandths of a second) 
    ''' since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">The time value stored as signed 64-bit integer</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixMilliseconds(value As Long) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (value = 0) OrElse (value < -62135596800000L) Then Return Date.MinValue
        ' These bounds are the seconds bounds times 1,000; values this size convert exactly to the
        ' Double that AddMilliseconds takes.
        If value > 253402300799000L Then Return DateMaximum

        ' Perform conversion from milliseconds (thousandths of a second) 
        ' to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddMilliseconds(value)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a double precision number as a Unix time value, which in this example 
    ''' returns the time in milliseconds since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">The time value stored as double</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixMilliseconds(value As Double) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (value = 0) OrElse (value < -62135596800000) Then Return Date.MinValue
        ' NaN passes these checks and is caught when AddMilliseconds throws. On .NET Framework
        ' fractional milliseconds are rounded away.
        If value > 253402300799000 Then Return DateMaximum

        ' Perform conversion from milliseconds (thousandths of a second) 
        ' to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddMilliseconds(value)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses a signed 64-bit integer value as a Unix time value, which in this 
    ''' overload returns the time in minutes since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="minutes">The time value stored as signed 64-bit integer</param>
    ''' <returns>Thursday, January 01, 1970 0:00:00</returns>
    Public Shared Function FromUnixMinutes(minutes As Long) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (minutes = 0) OrElse (minutes < -1035593280L) Then Return Date.MinValue
        ' Bounds are the seconds bounds divided by 60; 4,223,371,679 minutes is 9999-12-31
        ' 23:59:00, the last whole minute before DateMaximum.
        If minutes > 4223371679L Then Return DateMaximum

        ' Perform conversion from minutes to actual .NET DateTime value
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddMinutes(minutes)
        Catch
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Parses an unsigned 32-bit integer value as a "network" time (used over Internet Time Servers)
    ''' which stores the number of seconds since midnight January 1, 1900 to February 7, 2036.
    ''' </summary>
    ''' <param name="seconds">The time value stored as unsigned 32-bit integer</param>
    ''' <returns>Monday, January 01, 1900 0:00:00</returns>
    Public Shared Function FromNetworkTime(seconds As UInt32) As Date

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/NTP_Era
        ' These dates are stored in GMT (UTC)

        ' Check for 0 and for out of range values
        If (seconds = 0UI) Then Return Date.MinValue
        ' A UInt32 reaches at most 4,294,967,295 seconds, which is 2036-02-07 06:28:15 after this
        ' epoch.
        If seconds > 255611289599 Then Return DateMaximum

        ' Perform conversion from seconds to actual .NET DateTime value
        Dim epoch As Date = New Date(1900, 1, 1, 0, 0, 0)

        Try
            Return epoch.AddSeconds(seconds)
        Catch
            Return Date.MinValue
        End Try
    End Function

#End Region

#Region " Specialized Conversion Methods "

    ''' <summary>
    ''' Converts a date value to an unsigned 64-bit integer value as a birthdate (i.e. no time)
    ''' value used in Microsoft Passport. 
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToBirthdate(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http:'msdn2.microsoft.com/en-us/library/aa529850(VS.70).aspx

        Dim epoch As Date = New Date(1966, 12, 25, 23, 20, 0)

        Dim result As Long = 0

        Try
            ' Subtraction ignores Date.Kind, and dates before the epoch give negative ticks. A
            ' date exactly at the epoch gives 0, which FromBirthdate reads back as Date.MinValue
            ' rather than the epoch.
            result = (value - epoch).Ticks
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to an unsigned 64-bit integer value as a Windows
    ''' File Time (FILETIME), which stores the number of 100-nanosecond intervals 
    ''' since midnight January 1, 1601.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToFiletime(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://msdn2.microsoft.com/en-us/library/ms724284.aspx
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to ticks
        Dim epoch As Date = New Date(1601, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' Subtraction ignores Date.Kind, so a local time is measured as if it were UTC, and
            ' dates before 1601 give negative ticks. 1601-01-01 itself gives 0, which FromFiletime
            ' reads back as Date.MinValue; Date.MinValue gives -504,911,232,000,000,000, which
            ' FromFiletime also maps back to Date.MinValue.
            result = (value - epoch).Ticks
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Google Time value, which
    ''' stores the number of centiseconds since midnight 1/1/1601.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToGoogleTime(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://code.google.com/p/subtitleeditor/source/browse/trunk/src/domain/Support/GoogleTime.java?spec=svn2905&r=2905
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to ticks
        Dim result As Long = 0

        Try
            ' Integer division truncates toward zero while turning ticks into microsecond units:
            ' 15 ticks give 1, and -15 give -1.
            result = ToFiletime(value) \ 10
        Catch ex As Exception
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to an unsigned 64-bit integer value as a Gregorian 
    ''' calendar date value, which stores the number of 100-nanosecond intervals 
    ''' since midnight October 15, 1582.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToGregorianTime(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Ticks_(date_and_time)
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to ticks
        Dim epoch As Date = New Date(1582, 10, 15, 0, 0, 0)

        Dim result As Long = 0

        Try
            result = (value - epoch).Ticks
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a 
    ''' Macintosh Absolute Time, which stores the number of seconds since midnight 
    ''' January 1, 2001.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToMacAbsolute(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Mac_OS_Classic#Epoch_changes
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to seconds
        Dim epoch As Date = New Date(2001, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' CLng rounds a Double to the nearest whole number with halves going to the even one:
            ' 1.5 seconds gives 2, and 2.5 also gives 2.
            result = CLng((value - epoch).TotalSeconds)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a MacOS date value, which
    ''' stores the number of seconds between January 1, 1904 to Feb. 5, 2040. Seconds before
    ''' the epoch are stored as unsigned numbers (big-endian, twos-compliment format).
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToMacOS(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Classic_Mac_OS#Epoch_changes
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to seconds
        Dim epoch As Date = New Date(1904, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            result = CLng((value - epoch).TotalSeconds)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a 16-bit module date value, which
    ''' stores the number of days between January 1, 2000 to September 26, 2079.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToModuleDate(value As Date) As UInt16

        ' ============================================================
        ' Commonly seen in utilities that read .NET program files

        ' Perform conversion from actual .NET DateTime value to days
        Dim epoch As Date = New Date(2000, 1, 1)

        Dim result As UInt16
        Try
            ' CUShort rounds to the nearest day with halves going to the even one, so noon on
            ' 2000-01-02 (1.5 days) gives 2. Dates more than half a day before 2000-01-01, or past
            ' 65,535 days, overflow and the Catch returns 0, the same value as 2000-01-01.
            result = CUShort((value - epoch).TotalDays)
        Catch ex As Exception
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a "network" time value (used over Internet Time Servers, etc.)
    ''' which stores the number of seconds since 
    ''' midnight January 1, 1900 to February 7, 2036.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToNetworkTime(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/NTP_Era
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to seconds
        Dim epoch As Date = New Date(1900, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' The result is not limited to the UInt32 range FromNetworkTime accepts: dates before
            ' 1900 give negative values, and dates after 2036-02-07 06:28:15 exceed 4,294,967,295.
            ' Seconds round to nearest, halves to even.
            result = CLng((value - epoch).TotalSeconds)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Unix time value, 
    ''' which stores the number of whole days since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToUnixDays(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to days
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' The conversion rounds to the nearest day, halves to even, rather than truncating:
            ' 1970-01-01 18:00 gives 1, and 1970-01-01 12:00 gives 0.
            result = CType((value - epoch).TotalDays, Long)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Unix time value, 
    ''' which stores the number of whole hours since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToUnixHours(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to hours
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' Rounds to the nearest hour, halves to even: 00:45 gives 1, 00:30 gives 0, and 01:30
            ' gives 2.
            result = CType((value - epoch).TotalHours, Long)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Unix time value, 
    ''' which stores the number of microseconds (millionths of a second) 
    ''' since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToUnixMicroSeconds(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value
        ' to microseconds (millionths of a second)
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Dim timeSpan As TimeSpan
        Dim ticks As Long = 0
        Dim result As Long = 0

        Try
            timeSpan = value - epoch
            ticks = timeSpan.Ticks
            If ticks <> 0 Then
                ' Integer division truncates toward zero, so ticks below a microsecond are
                ' dropped: 15 ticks give 1, and -15 give -1.
                result = ticks \ 10
            End If
        Catch
            Return result
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Unix time value, 
    ''' which stores the number of milliseconds (one-thousandths of a second) 
    ''' since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToUnixMilliSeconds(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value
        ' to milliseconds (thousandths of a second)
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' Rounds to the nearest millisecond, halves to even: 0.5 ms gives 0 and 1.5 ms gives
            ' 2.
            result = CType((value - epoch).TotalMilliseconds, Long)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Unix time value, 
    ''' which stores the number of whole minutes since midnight 1/1/1970.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToUnixMinutes(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to minutes
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Dim result As Long = 0

        Try
            ' Rounds to the nearest minute, halves to even: 00:00:45 gives 1, 00:00:30 gives 0,
            ' and 00:01:30 gives 2.
            result = CType((value - epoch).TotalMinutes, Long)
        Catch
            Return result
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Converts a date value to a signed 64-bit integer value as a Unix time 
    ''' value which stores the number of seconds since midnight January 1, 1970.
    ''' Dates before the epoch give negative values.
    ''' </summary>
    ''' <param name="value">A valid date/time value</param>
    ''' <returns>Just the numbers-please, sir!</returns>
    Public Shared Function ToUnixSeconds(value As Date) As Long

        ' ============================================================
        ' Based upon information in: http://en.wikipedia.org/wiki/Year_2038_problem
        ' These dates are stored in GMT (UTC)

        ' Perform conversion from actual .NET DateTime value to seconds
        Dim epoch As Date = New Date(1970, 1, 1, 0, 0, 0)

        Dim timespan As TimeSpan
        Dim result As Long = 0

        Try
            timespan = value - epoch
            ' Rounds to the nearest second, halves to even: 0.5 s gives 0 and 1.5 s gives 2. Dates
            ' before 1970 give negative values.
            result = CType(timespan.TotalSeconds, Long)
        Catch
            Return result
        End Try
        Return result
    End Function

#End Region

    ' Returns True if the numbers can be used as a date
    Private Shared Function CheckDateParts(year As Integer, month As Integer, day As Integer, hour As Integer, minutes As Integer, seconds As Integer) As Boolean

        ' Check and see if components are all in valid range
        If (month < 1) OrElse (month > 12) Then Return False
        ' Month must be validated before this line, because DaysInMonth throws for a month outside
        ' 1 to 12. Day is then checked against the real length of that month, so 29 February
        ' passes only in a leap year.
        If (day < 1) OrElse (day > System.DateTime.DaysInMonth(year, month)) Then Return False
        If (hour < 0) OrElse (hour > 23) Then Return False
        If (minutes < 0) OrElse (minutes > 59) Then Return False
        ' Seconds above 59 can only come from the DOS fields, whose 5 bits doubled reach 62.
        If (seconds < 0) OrElse (seconds > 59) Then Return False

        Return True

    End Function

End Class
