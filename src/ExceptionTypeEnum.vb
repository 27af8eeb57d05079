''' <summary>
''' Byte-sized severity levels; values from Warning upward are distinct powers of two.
''' </summary>
Public Enum ExceptionTypeEnum As Byte
    Info = 0
    Warning = 1
    Critical = 2
    LogicError = 4
    FatalAndStop = 8
    Security = 16
End Enum
