''' <summary>
''' Holds one color entry: a 32-bit entry number, three 16-bit red, green and blue values, a flags
''' byte and a padding byte.
''' </summary>
Public Structure XWDColor
    Public EntryNumber As UInteger
    Public Red As UShort
    Public Green As UShort
    Public Blue As UShort
    Public Flags As Byte
    Public Padding As Byte
End Structure
