''' <summary>
''' A type that fills itself from a <see cref="System.IO.BinaryReader">BinaryReader</see>.
''' </summary>
Public Interface IBinaryReadable
    Sub ReadFrom(ByVal reader As System.IO.BinaryReader)
End Interface
