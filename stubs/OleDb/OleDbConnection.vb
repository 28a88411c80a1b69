' Stand-in for System.Data.OleDb's OleDbConnection, OleDbConnectionStringBuilder and OleDbException with the
' Microsoft Jet 4.0 provider (not available here). The connection string's Data Source names the "Access" file,
' which is a SQLite file opened through Mono.Data.Sqlite. Linked as source into each project that uses OleDb,
' so that these types shadow Mono's, which throw in every constructor.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnectionStringBuilder
        Inherits Global.System.Data.Common.DbConnectionStringBuilder
    End Class

    Public NotInheritable Class OleDbException
        Inherits Global.System.Data.Common.DbException

        Public Sub New(message As String, inner As Global.System.Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class OleDbConnection
        Inherits Global.System.Data.Common.DbConnection

        Friend ReadOnly Inner As New Global.Mono.Data.Sqlite.SqliteConnection()
        Private mConnectionString As String

        Shared Sub New()
            Global.Mono.Data.Sqlite.SqliteFunction.RegisterFunction(GetType(JetBinary))
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                mConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim b As New OleDbConnectionStringBuilder()
                b.ConnectionString = mConnectionString
                Return If(b.ContainsKey("Data Source"), CStr(b("Data Source")), String.Empty)
            End Get
        End Property

        ''' <summary>Jet opens an existing file only; a missing one fails with Jet's message.</summary>
        Public Overrides Sub Open()
            Dim sFile As String = DataSource
            ' Only Data Source is read; Provider, a database password and every other keyword are
            ' ignored, where System.Data.OleDb passes them to the provider.
            If Not Global.System.IO.File.Exists(sFile) Then
                Throw New OleDbException("Could not find file '" & sFile & "'.", Nothing)
            End If
            Dim b As New Global.Mono.Data.Sqlite.SqliteConnectionStringBuilder()
            b.DataSource = sFile
            Inner.ConnectionString = b.ConnectionString
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Shadows Function CreateCommand() As OleDbCommand
            Return New OleDbCommand(String.Empty, Me)
        End Function

        Protected Overrides Function CreateDbCommand() As Global.System.Data.Common.DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As Global.System.Data.IsolationLevel) As Global.System.Data.Common.DbTransaction
            ' The isolation level is not used, and the object returned is a SQLite transaction,
            ' not an OleDbTransaction.
            Return Inner.BeginTransaction()
        End Function

        Public Overrides ReadOnly Property State As Global.System.Data.ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' This fixed text is returned even on a closed connection, where System.Data.OleDb
                ' throws InvalidOperationException.
                Return "04.00.0000"
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New Global.System.NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Jet's conversion of a text value assigned to a binary column: its UCS-2 (UTF-16LE) bytes.</summary>
    <Global.Mono.Data.Sqlite.SqliteFunction(Name:="JetBinary", Arguments:=1, FuncType:=Global.Mono.Data.Sqlite.FunctionType.Scalar)>
    Friend Class JetBinary
        Inherits Global.Mono.Data.Sqlite.SqliteFunction

        Public Overrides Function Invoke(args() As Object) As Object
            If TypeOf args(0) Is String Then Return Global.System.Text.Encoding.Unicode.GetBytes(CStr(args(0)))
            Return args(0)
        End Function
    End Class

End Namespace
