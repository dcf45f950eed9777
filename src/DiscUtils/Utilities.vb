' Static helpers that decode little-endian integers, GUIDs and FILETIME dates from byte arrays,
' read an IBuffer until a requested count is filled, and do integer rounding and power-of-two
' logarithms. The integer readers build on one another: the 64-bit and signed readers are
' assembled from ToUInt32LittleEndian.
Imports DiscUtils.Streams

Imports System.IO
Imports System.Runtime.InteropServices


Namespace DiscUtils

	Public Class Utilities

		Public Shared Function BytesToString(ByVal data() As Byte, ByVal offset As Integer, ByVal count As Integer) As String
			' Each byte becomes the character with the same code, so 0x41 gives "A" and bytes
			' above 0x7F land in the Latin-1 range of UTF-16.
			Dim teststr((count - 1)) As Char

			For ctr = 0 To ((count) - 1)
				teststr(ctr) = Convert.ToChar(data(ctr + offset))
			Next
			Return New String(teststr)
		End Function

		Public Shared Function Ceil(ByVal numerator As Integer, ByVal denominator As Integer) As Integer
			' Integer division rounded up for positive operands, e.g. Ceil(10, 4) = 13 \ 4 = 3.
			Return ((numerator + (denominator - 1)) \ denominator)
		End Function

		Public Shared Function Ceil(ByVal numerator As Long, ByVal denominator As Long) As Long
			Return ((numerator + (denominator - 1)) \ denominator)
		End Function

		Public Shared Function Log2(ByVal val As Integer) As Integer
			If val = 0 Then
				Throw New ArgumentException("Log2 of zero is undefined", "val")
			End If
			Dim result As Integer = 0
			' Counts trailing zero bits. For 8 it shifts three times to reach 1 and returns 3,
			' while 12 stops at 3 after two shifts and falls through to the exception.
			While Not ((val And 1) = 1)
				val = (val >> 1)
				result = result + 1
			End While
			If val = 1 Then
				Return result
			Else
				Throw New ArgumentException("Log2 of values other than powers of 2 is undefined", "val")
			End If
		End Function

		Public Shared Function ReadAll(ByVal buffer As IBuffer) As Byte()
			' CInt throws OverflowException for capacities above Integer.MaxValue, so the whole
			' buffer must fit in one array.
			Return Utilities.ReadFully(buffer, 0, CInt(buffer.Capacity))
		End Function

		Public Shared Function ReadDateTime(ByVal buffer() As Byte, ByVal offset As Integer) As Date
			Return DateConverter.FromFiletime(Utilities.ToInt64LittleEndian(buffer, offset))
		End Function

		Public Shared Function ReadFully(ByVal buffer As IBuffer, ByVal pos As Long, ByVal count As Integer) As Byte()
			Dim allBytes((count) - 1) As Byte
			Dim totalRead As Integer = ReadFully(buffer, pos, allBytes, 0, count)
			If totalRead = count Then
				Return allBytes
			Else
				Throw New IOException("Unable to read all bytes (" & count & ")")
			End If
		End Function

		Public Shared Function ReadFully(ByVal buffer As IBuffer, ByVal pos As Long, ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer) As Integer
			Dim totalRead As Integer = 0
			' Read may return fewer bytes than asked for. The loop keeps reading from the advanced
			' position until length bytes are in or a call returns 0, and the caller gets the
			' possibly short total.
			Dim numRead As Integer = buffer.Read(pos, data, offset, length)
			While numRead > 0
				totalRead = (totalRead + numRead)
				If totalRead = length Then
					Exit While
				Else
					numRead = buffer.Read((pos + totalRead), data, (offset + totalRead), (length - totalRead))
				End If
			End While
			Return totalRead
		End Function

		Public Shared Function RoundUp(ByVal value As Long, ByVal unit As Long) As Long
			' Rounds up to a multiple of unit, e.g. RoundUp(10, 4) = (13 \ 4) * 4 = 12.
			Return ((value + (unit - 1)) \ unit) * unit
		End Function

		Public Shared Function RoundUp(ByVal value As Integer, ByVal unit As Integer) As Integer
			Return ((value + (unit - 1)) \ unit) * unit
		End Function

		Public Shared Function ToGuidLittleEndian(ByVal buffer As Byte(), ByVal offset As Integer) As Guid
			Dim bytes((16) - 1) As Byte
			' Guid(Byte()) reads its first three fields in little-endian order, so the 16 bytes
			' are passed exactly as stored.
			Array.Copy(buffer, offset, bytes, 0, 16)
			Return New Guid(bytes)
		End Function

		Public Shared Function ToInt32LittleEndian(ByVal buffer As Byte(), ByVal offset As Integer) As Integer
			' A BitConverter round trip reinterprets the unsigned bits as signed, e.g. FF FF FF FF
			' gives -1.
			Return System.BitConverter.ToInt32(System.BitConverter.GetBytes(Utilities.ToUInt32LittleEndian(buffer, offset)), 0)
		End Function

		Public Shared Function ToInt64LittleEndian(ByVal buffer As Byte(), ByVal offset As Integer) As Long
			Return System.BitConverter.ToInt64(System.BitConverter.GetBytes(Utilities.ToUInt64LittleEndian(buffer, offset)), 0)
		End Function

		Public Shared Function ToUInt16LittleEndian(ByVal buffer As Byte(), ByVal offset As Integer) As UShort
			Return CUShort((((CInt(buffer(offset + 1)) << 8) _
										   And 65280) _
											Or (buffer(offset + 0) _
										   And 255)))
		End Function

		Public Shared Function ToUInt32LittleEndian(ByVal buffer As Byte(), ByVal offset As Integer) As UInteger
			' CInt(b) << 24 can go negative, so the And with a Long mask widens the value and
			' keeps only bits 24 to 31; bytes 78 56 34 12 give &H12345678.
			Return CUInt(((CInt(buffer(offset + 3)) << 24) _
										   And 4278190080L) Or ((CInt(buffer(offset + 2)) << 16) _
										   And 16711680L) Or ((CInt(buffer(offset + 1)) << 8) _
										   And 65280L) Or (buffer(offset + 0) _
										   And 255L))
		End Function

		Public Shared Sub WriteBytesLittleEndian(ByVal val As UShort, ByVal buffer As Byte(), ByVal offset As Integer)
			buffer(offset) = CByte((val And 255))
			buffer(offset + 1) = CByte(((val >> 8) _
							   And 255))
		End Sub

		Public Shared Function ToUInt64LittleEndian(ByVal buffer As Byte(), ByVal offset As Integer) As ULong
			' The dword at offset + 4 supplies the high 32 bits.
			Return ((CType(Utilities.ToUInt32LittleEndian(buffer, (offset + 4)), ULong) << 32) Or Utilities.ToUInt32LittleEndian(buffer, (offset + 0)))
		End Function

	End Class

End Namespace
