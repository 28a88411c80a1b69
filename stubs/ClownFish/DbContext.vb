' Stand-in for ClownFish's DbContext (a third-party ORM that no registry serves): a named connection
' over ADO.NET. Commands of DbHelper open the connection and leave it open until Dispose, so a
' #temporary table made by one command is still there for the next one and for SqlBulkCopy.
Public Class DbContext
    Implements IDisposable

    Private Class ConnectionInfo
        Public ProviderName As String
        Public ParamPrefix As String
        Public ConnectionString As String
    End Class

    Private Shared ReadOnly mInfos As New Dictionary(Of String, ConnectionInfo)(StringComparer.OrdinalIgnoreCase)

    Public Shared Sub RegisterDbConnectionInfo(ByVal configName As String, ByVal providerName As String, ByVal paramPrefix As String, ByVal connectionString As String)
        SyncLock mInfos
            mInfos(configName) = New ConnectionInfo With {.ProviderName = providerName, .ParamPrefix = paramPrefix, .ConnectionString = connectionString}
        End SyncLock
    End Sub

    Private mConnection As DbConnection
    Friend ReadOnly ParamPrefix As String

    ''' <summary>
    ''' A context on the registered connection configName; a connectionString that is not empty replaces
    ''' the registered one. useTransaction is False in every caller, so commands run without one.
    ''' </summary>
    Public Sub New(ByVal configName As String, ByVal connectionString As String, ByVal useTransaction As Boolean)
        Dim info As ConnectionInfo
        SyncLock mInfos
            info = mInfos(configName)
        End SyncLock
        ParamPrefix = info.ParamPrefix
        mConnection = CreateConnection(info.ProviderName)
        mConnection.ConnectionString = If(String.IsNullOrEmpty(connectionString), info.ConnectionString, connectionString)
    End Sub

    Public ReadOnly Property Connection As DbConnection
        Get
            Return mConnection
        End Get
    End Property

    Friend Function CreateCommand(ByVal sText As String, ByVal type As CommandType) As DbCommand
        If mConnection.State <> ConnectionState.Open Then mConnection.Open()
        Dim cmd As DbCommand = mConnection.CreateCommand()
        cmd.CommandText = sText
        cmd.CommandType = type
        Return cmd
    End Function

    Friend Sub AddParameter(ByVal cmd As DbCommand, ByVal sName As String, ByVal value As Object)
        Dim p As DbParameter = cmd.CreateParameter()
        p.ParameterName = ParamPrefix & sName
        p.Value = If(value, DBNull.Value)
        cmd.Parameters.Add(p)
    End Sub

    ' Connection types found for provider names (Nothing: the framework's factory).
    Private Shared ReadOnly mTypes As New Dictionary(Of String, Type)

    ''' <summary>
    ''' The provider's connection. A provider compiled into the program itself comes first: the OleDb
    ''' stand-in is linked source inside each program (namespace System.Data.OleDb in the program's
    ''' assembly), so for a provider name N a DbConnection class in namespace N of the entry assembly or
    ''' of another loaded assembly outside the GAC is taken. Else the framework's DbProviderFactories.
    ''' </summary>
    Private Shared Function CreateConnection(ByVal providerName As String) As DbConnection
        Dim found As Type = Nothing
        SyncLock mTypes
            If Not mTypes.TryGetValue(providerName, found) Then
                found = FindConnectionType(providerName)
                mTypes(providerName) = found
            End If
        End SyncLock
        If found IsNot Nothing Then Return CType(Activator.CreateInstance(found), DbConnection)
        Return DbProviderFactories.GetFactory(providerName).CreateConnection()
    End Function

    Private Shared Function FindConnectionType(ByVal providerName As String) As Type
        Return BuildManager.ProgramTypes().FirstOrDefault(Function(t) t.Namespace = providerName AndAlso Not t.IsAbstract AndAlso GetType(DbConnection).IsAssignableFrom(t))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mConnection IsNot Nothing Then mConnection.Dispose()
        mConnection = Nothing
    End Sub

End Class
