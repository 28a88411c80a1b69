Public Enum DBErrCode
    ''' <summary>
    ''' 数据完整
    ''' </summary>
    ''' <remarks></remarks>
    CodeNull

    ''' <summary>
    ''' 找不到数据库
    ''' </summary>
    ''' <remarks></remarks>
    DBDatabaseNull

    ''' <summary>
    ''' 连接数据库发生错误
    ''' </summary>
    ''' <remarks></remarks>
    DBConnectionErr

    ''' <summary>
    ''' 验证用户失败
    ''' </summary>
    ''' <remarks></remarks>
    DBSQLUserErr

    ''' <summary>
    ''' 打开数据库失败
    ''' </summary>
    ''' <remarks></remarks>
    DBOpenErr

    ''' <summary>
    ''' 正在使用不能删除
    ''' </summary>
    ''' <remarks></remarks>
    DBDeleletErr_Use

    ''' <summary>
    ''' 文件受损
    ''' </summary>
    ''' <remarks></remarks>
    DBFileErr

    ''' <summary>
    ''' 文件已存在
    ''' </summary>
    ''' <remarks></remarks>
    DBExist

    ''' <summary>
    ''' 数据库版本过低，不予支持
    ''' </summary>
    ''' <remarks></remarks>
    DBDoorDBVerLow

End Enum
