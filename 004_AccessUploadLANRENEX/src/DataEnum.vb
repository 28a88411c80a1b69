''' <summary>
'''数据库异常
''' </summary>
''' <remarks></remarks>
Public Enum DBErrCode
    '''没有异常
    CodeNull = 0
    '''数据库未连接
    DBDatabaseNull
    '''连接异常
    DBConnectionErr
    '''用户SQL异常
    DBSQLUserErr
    '''数据库打开异常
    DBOpenErr
    '''数据库在使用中
    DBDeleletErr_Use
    '''数据库文件异常
    DBFileErr
    ''' <summary>
    ''' Values after CodeNull are implicit and consecutive, so this is 7. Inserting a member above
    ''' shifts every later value.
    ''' </summary>
    DBExist
    '''返回不支持的数据库版本
    DBDoorDBVerLow
End Enum
''' <summary>
'''日志模式
''' </summary>
''' <remarks></remarks>
Public Enum DBLogMode
    '''本机
    OnWindows
    ''' <summary>
    ''' This equals 1, and OnWindows is 0.
    ''' </summary>
    OnSQLServer
End Enum
