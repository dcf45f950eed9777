Namespace Extensions

    ''' <summary>
    ''' The reading mode ReadString picks from its actualLength argument.
    ''' </summary>
    Public Enum EnumComponents
        ''' <summary>actualLength 0: up to count bytes in the code page, switching to Combined on a zero at an odd index.</summary>
        Ansi
        ''' <summary>actualLength = count: exactly count bytes, decoded in the code page.</summary>
        Unicode
        ''' <summary>actualLength above count, or after the switch: UTF-16 text.</summary>
        Combined
    End Enum

End Namespace
