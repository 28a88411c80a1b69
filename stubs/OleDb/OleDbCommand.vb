' Stand-in for System.Data.OleDb's OleDbCommand with the Microsoft Jet 4.0 provider (not available here). It runs
' the Jet SQL it is given on the SQLite file of its OleDbConnection, translated where SQLite differs:
' "Select Top n ..." and Jet's text-to-binary conversion when a text column is assigned to a binary column.
' SQLite's errors come back as OleDbException.
Namespace Global.System.Data.OleDb

    Public Class OleDbCommand
        Inherits Global.System.Data.Common.DbCommand

        Private ReadOnly mInner As New Global.Mono.Data.Sqlite.SqliteCommand()
        Private mConnection As OleDbConnection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            mConnection = connection
        End Sub

        Public Overrides Property CommandText As String

        Private Function Prepared() As Global.Mono.Data.Sqlite.SqliteCommand
            mInner.Connection = mConnection.Inner
            mInner.CommandText = Translate(CommandText)
            Return mInner
        End Function

        Private Function Translate(sql As String) As String
            Dim opt = Global.System.Text.RegularExpressions.RegexOptions.IgnoreCase Or Global.System.Text.RegularExpressions.RegexOptions.Singleline
            Dim m = Global.System.Text.RegularExpressions.Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+(.*?)[\s;]*$", opt)
            ' LIMIT n stops at exactly n rows, while Jet's TOP n also returns the rows that tie
            ' with the last one under ORDER BY.
            If m.Success Then Return "select " & m.Groups(2).Value & " limit " & m.Groups(1).Value
            m = Global.System.Text.RegularExpressions.Regex.Match(sql, "^(\s*update\s+\[?(\w+)\]?\s+set\s+\[?(\w+)\]?\s*=\s*)(\[?\w+\]?)(.*)$", opt)
            If m.Success AndAlso ColumnType(m.Groups(2).Value, m.Groups(3).Value).Contains("binary") Then
                Return m.Groups(1).Value & "JetBinary(" & m.Groups(4).Value & ")" & m.Groups(5).Value
            End If
            Return sql
        End Function

        Private Function ColumnType(table As String, column As String) As String
            Using c As New Global.Mono.Data.Sqlite.SqliteCommand("PRAGMA table_info([" & table & "])", mConnection.Inner)
                Using r = c.ExecuteReader()
                    While r.Read()
                        If String.Equals(CStr(r("name")), column, Global.System.StringComparison.OrdinalIgnoreCase) Then Return CStr(r("type")).ToLowerInvariant()
                    End While
                End Using
            End Using
            Return String.Empty
        End Function

        ''' <summary>Runs the translated command; SQLite's errors come back as OleDbException.</summary>
        Private Function Run(Of T)(f As Global.System.Func(Of Global.Mono.Data.Sqlite.SqliteCommand, T)) As T
            Try
                Return f(Prepared())
            Catch ex As Global.Mono.Data.Sqlite.SqliteException
                ' The message is SQLite's own text rather than Jet's wording for the same error.
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Run(Function(c) c.ExecuteNonQuery())
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Run(Function(c) c.ExecuteScalar())
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return CType(ExecuteDbDataReader(Global.System.Data.CommandBehavior.Default), OleDbDataReader)
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As Global.System.Data.CommandBehavior) As Global.System.Data.Common.DbDataReader
            Return Run(Function(c) New OleDbDataReader(c.ExecuteReader(behavior)))
        End Function

        Protected Overrides Property DbConnection As Global.System.Data.Common.DbConnection
            Get
                Return mConnection
            End Get
            Set(value As Global.System.Data.Common.DbConnection)
                mConnection = CType(value, OleDbConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As Global.System.Data.Common.DbParameterCollection
            Get
                Return mInner.Parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As Global.System.Data.Common.DbParameter
            Return mInner.CreateParameter()
        End Function

        Protected Overrides Property DbTransaction As Global.System.Data.Common.DbTransaction
            Get
                Return mInner.Transaction
            End Get
            Set(value As Global.System.Data.Common.DbTransaction)
                mInner.Transaction = CType(value, Global.Mono.Data.Sqlite.SqliteTransaction)
            End Set
        End Property

        ''' <summary>
        ''' CommandTimeout starts at 0 here, not System.Data.OleDb's 30, and CommandType starts at 0
        ''' rather than Text; neither is read when the command runs.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer
        Public Overrides Property CommandType As Global.System.Data.CommandType
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As Global.System.Data.UpdateRowSource

        ''' <summary>
        ''' Cancel and Prepare do nothing here, while System.Data.OleDb hands both to the provider.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub
    End Class

End Namespace
