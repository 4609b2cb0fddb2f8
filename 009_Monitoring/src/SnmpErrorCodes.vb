' Declares a class holding only a nested enumeration of fifteen integer codes, numbered 1 to 19,
' with 5, 6, 9 and 10 absent.
Option Strict Off
Option Explicit On

Imports System
Imports IXMEBEX.Fallback.PELRARIO.Common

Friend Class SnmpErrorCodes

    Enum ErrorCode
        Code1 = 1
        Code2 = 2
        Code3 = 3
        Code4 = 4
        Code7 = 7
        Code8 = 8
        Code11 = 11
        Code12 = 12
        Code13 = 13
        Code14 = 14
        Code15 = 15
        Code16 = 16
        Code17 = 17
        Code18 = 18
        Code19 = 19
    End Enum

End Class
