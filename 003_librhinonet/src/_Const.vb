' Defines shared enumerations for foot direction, foot side, axis type and axis direction, each
' Integer-backed with Unset at zero, plus an internal default decimal resolution.
Imports Rhino.DocObjects.Tables
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports [lib].net

Public Enum eFootDirection As Integer
    [Unset] = 0
    [X] = 1
    [XReversed] = 2
    [Y] = 3
    [YReversed] = 4
End Enum


Public Enum eFootSide As Integer
    [Unset] = 0
    [Right] = 1
    [Left] = 2
End Enum


Public Enum eAxisType As Integer
    [Unset] = 0
    [HeelAxis] = 1
    [OpticalAxis] = 2
    [MiddleAxis] = 3
End Enum


Public Enum eAxisDirection As Integer
    [Unset] = 0
    [X] = 1
    [Y] = 2
    [Z] = 3
    [User] = 4
End Enum

Friend Module _Const
    ' GENERAL
    Friend Const cDefaultDecimalResolution As Integer = 12

End Module
