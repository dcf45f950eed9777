Namespace Serialization
	''' <summary>
	''' The Int32 code written before each value, telling readValue how to decode it.
	''' </summary>
	Public Enum ValueKind
		VNull = 0
		VUnknown = 1
		VBoolean = 2
		VByte = 3
		VByteArray = 4
		VChar = 5
		VCharArray = 6
		VDate = 7
		VDecimal = 8
		VDouble = 9
		VInt16 = 10
		VInt32 = 11
		VInt32Array = 12
		VInt64 = 13
		VInt64Array = 14
		VSByte = 15
		VSingle = 16
		VString = 17
		VStringArray = 18
		VUInt16 = 19
		VUInt32 = 20
		VUInt64 = 21
		VList = 22
		VDictionaryStringKey = 23
		VDictionaryIntegerKey = 24
		VGuid = 25
	End Enum
End Namespace
