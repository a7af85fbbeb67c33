'The primitive data types of the definition file, numbered as the type tables in frmMain.InitVariables.
'Index Mod 3 is 0 for signed, 1 for unsigned and 2 for char or floating types.
Public Enum ENUM_Types
    SFC_SByte
    SFC_Byte
    SFC_Char
    SFC_SInteger
    SFC_UInteger
    SFC_WChar
    SFC_Int
    SFC_UInt
    SFC_Float
    SFC_SLong
    SFC_ULong
    SFC_Double
End Enum
