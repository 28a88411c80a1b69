''' <summary>
''' Command codes that the command classes set in mCommandCode; the values are those of
''' ConnectMain.eCommandCode for the same commands.
''' </summary>
Public Enum CmdCode
    UserWrite = 31
    UploadRecord = 40
End Enum

''' <summary>
''' Command codes of the FC989M driver.
''' </summary>
Public Enum CmdCode2
    ReadSN = 1
    ReadMifarePW = 3
    SetICCheckPassword = 112
    GetICCheckPassword = 113
    SetDisabledMifare = 295
    GetDisabledMifare = 296
End Enum
