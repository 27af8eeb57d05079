' Byte-sized log levels, sharing the Info, Warning, Critical and Security values of
' ExceptionTypeEnum.
Option Explicit On

Namespace MSSQL
Public Enum SQLLogTypeEnum As Byte
    Info = 0
    Warning = 1
    Critical = 2
    Security = 16
End Enum
End Namespace
