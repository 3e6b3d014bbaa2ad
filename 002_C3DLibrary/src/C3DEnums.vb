''' <summary>
''' Enumerations for this library; trajectory component values double as residual/X/Y/Z array
''' indexes.
''' </summary>
Public Enum EC3DAnalogFormats
    Unsigned = 0
    Signed = 1
End Enum
Public Enum EC3DDataFormats
    PC = 0
    DEC = 1
    MIPS = 2
End Enum
Public Enum EC3DTrajectoryComponent
    Redisual = 0
    X = 1
    Y = 2
    Z = 3
    XYZ = 4
End Enum
