Namespace Serialization
	''' <summary>
	''' The leading Int32 tag of a DictionarySerializer buffer, naming the kind of its top-level keys.
	''' </summary>
	Public Enum DictionaryType
		Unknown = 0
		IntegerKey = 1
		StringKey = 2
	End Enum
End Namespace
