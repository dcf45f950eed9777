' Builds a sorted array of date/time format strings from the patterns a culture-independent
' DateTimeFormatInfo returns for seven standard specifiers, plus a fixed list of year-first
' compact and dash-separated patterns.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization

Public Class DateTimePatterns
    ''' <summary>
    ''' Gets collection of all Date/Time "standard" patterns (formats).
    ''' </summary>
    ''' <returns>Array of Date/Time string formats</returns>
    Public Shared Function GetAllDateTimePatterns() As String()
        Dim dtp As String()
        Dim di As DateTimeFormatInfo
        Dim r As New List(Of String)

        ' The parameterless constructor gives invariant-culture patterns, so the output does not
        ' depend on the thread's current culture.
        di = New DateTimeFormatInfo

        dtp = di.GetAllDateTimePatterns("d"c)
        r.AddRange(dtp)
        dtp = di.GetAllDateTimePatterns("D"c)
        r.AddRange(dtp)
        dtp = di.GetAllDateTimePatterns("f"c)
        r.AddRange(dtp)
        dtp = di.GetAllDateTimePatterns("g"c)
        r.AddRange(dtp)
        dtp = di.GetAllDateTimePatterns("G"c)
        r.AddRange(dtp)
        dtp = di.GetAllDateTimePatterns("s"c)
        r.AddRange(dtp)
        dtp = di.GetAllDateTimePatterns("U"c)
        r.AddRange(dtp)

        ' Additional patterns
        r.Add("yyyyMMddHHmmss")
        r.Add("yyyyMMddHHmm")
        r.Add("yyyyMMddHH")
        r.Add("yyyyMMdd")
        r.Add("yyyyMMdd")
        r.Add("yyyyMMdd")
        r.Add("yyyyMM")

        r.Add("yyyy-MM-dd-HH-mm-ss")
        r.Add("yyyy-MM-dd-HH-mm")
        r.Add("yyyy-MM-dd-HH")
        r.Add("yyyyMMdd")
        r.Add("yyyy-MM-dd")
        r.Add("yyyy-MM")
        r.Add("yyyy")

        ' Default string ordering interleaves the added patterns alphabetically with the standard
        ' ones, and repeated entries such as yyyyMMdd are kept.
        r.Sort()

        Return r.ToArray
    End Function
End Class
