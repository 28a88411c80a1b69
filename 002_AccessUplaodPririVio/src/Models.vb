' Enumerations of database error codes and of database login modes; ModMain converts its stored
' CheckType into a DBLogMode value.
Imports ClownFish

Public Enum DBErrCode

    CodeNull = 0
    DBDatabaseNull = 1
    DBConnectionErr = 2
    DBSQLUserErr = 3
    DBOpenErr = 4

    DBDeleletErr_Use = 5
    DBFileErr = 6
    DBExist = 7

    DBDoorDBVerLow = 8
End Enum

Public Enum DBLogMode
    OnWindows = 0
    OnSQLServer = 1
End Enum
