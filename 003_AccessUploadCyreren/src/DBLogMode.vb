Public Enum DBLogMode
    ''' <summary>
    ''' 在 Windows 登入
    ''' </summary>
    ''' <remarks></remarks>
    OnWindows = 0
    ''' <summary>
    ''' 在 SQLServer 登入
    ''' </summary>
    ''' <remarks></remarks>
    OnSQLServer = 1
End Enum
