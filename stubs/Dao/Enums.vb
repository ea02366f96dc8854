' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), doing the database work on SQLite:
' the DAO enumerations the connector uses, with DAO's numeric values.

Public Enum RecordsetTypeEnum
    dbOpenTable = 1
    dbOpenDynaset = 2
    dbOpenSnapshot = 4
End Enum

Public Enum RecordsetOptionEnum
    dbReadOnly = 4
    dbFailOnError = 128
End Enum

Public Enum UpdateTypeEnum
    dbUpdateRegular = 1
End Enum

Public Enum WorkspaceTypeEnum
    dbUseJet = 2
End Enum

Public Enum DataTypeEnum
    dbBoolean = 1
    dbByte = 2
    dbInteger = 3
    dbLong = 4
    dbDouble = 7
    dbText = 10
    dbMemo = 12
    dbChar = 18
    dbDecimal = 20
    dbFloat = 21
End Enum
