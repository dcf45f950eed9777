Namespace Converters
  ''' <summary>
  ''' Each function maps Nothing to an empty nullable and otherwise converts. DBNull.Value is not
  ''' Nothing, so it reaches the conversion.
  ''' </summary>
  Public Class ConvertNullable

#Region "Int64"
    Public Shared Function ToInt64(ByVal value As Object) As Long?

      ' CLng converts strings and other numbers and rounds halves to even: 2.5 gives 2 and 3.5
      ' gives 4. Out-of-range values throw OverflowException.
      Return If(value Is Nothing, New Long?(), CLng(value))

    End Function

#End Region

#Region "Int32"
    Public Shared Function ToInt32(ByVal value As Object) As Integer?

      Return If(value Is Nothing, New Integer?(), CInt(value))

    End Function

#End Region

#Region "Int16"
    Public Shared Function ToInt16(ByVal value As Object) As Short?

      ' 40000 lies outside -32768 to 32767, so CShort throws OverflowException.
      Return If(value Is Nothing, New Short?(), CShort(value))

    End Function

#End Region

#Region "UInt64"
    Public Shared Function ToUInt64(ByVal value As Object) As ULong?

      Return If(value Is Nothing, New ULong?(), CULng(value))

    End Function

#End Region

#Region "UInt32"
    Public Shared Function ToUInt32(ByVal value As Object) As UInt32?

      Return If(value Is Nothing, New UInt32?(), CUInt(value))

    End Function

#End Region

#Region "UInt16"
    Public Shared Function ToUInt16(ByVal value As Object) As UInt16?

      Return If(value Is Nothing, New UInt16?(), CUShort(value))

    End Function

#End Region

#Region "Boolean"
    Public Shared Function ToBoolean(ByVal value As Object) As Boolean?

      ' CBool treats any nonzero number as True and parses the strings True and False.
      Return If(value Is Nothing, New Boolean?(), CBool(value))

    End Function

#End Region

#Region "GUID"
    Public Shared Function ToGuid(ByVal value As Object) As Guid?

      ' CType from Object to Guid only unboxes, so a Guid string is not parsed and throws
      ' InvalidCastException.
      Return If(value Is Nothing, New Guid?(), CType(value, Guid))

    End Function

#End Region

#Region "DateTime"
    Public Shared Function ToDateTime(ByVal value As Object) As DateTime?

      ' DirectCast converts nothing: only a boxed DateTime succeeds, and a string throws
      ' InvalidCastException.
      Return If(value Is Nothing, New DateTime?(), DirectCast(value, DateTime?))

    End Function

#End Region

#Region "Double"
    Public Shared Function ToDouble(ByVal value As Object) As Double?

      ' A boxed Integer throws InvalidCastException here; only a boxed Double succeeds.
      Return If(value Is Nothing, New Double?(), DirectCast(value, Double?))

    End Function

#End Region

  End Class
End Namespace
