' Stand-in for System.Data.OleDb's OleDbDataReader with the Microsoft Jet 4.0 provider (not available here):
' it reads the rows of a query on the SQLite file that stands in for the Access database.
Namespace Global.System.Data.OleDb

    Public Class OleDbDataReader
        Inherits Global.System.Data.Common.DbDataReader

        Private ReadOnly r As Global.Mono.Data.Sqlite.SqliteDataReader

        Friend Sub New(reader As Global.Mono.Data.Sqlite.SqliteDataReader)
            r = reader
        End Sub

        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function

        Public Overrides Sub Close()
            r.Close()
        End Sub

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return r(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return r(name)
            End Get
        End Property

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return r.GetOrdinal(name)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return r.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return r.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return r.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return r.RecordsAffected
            End Get
        End Property

        Public Overrides Function NextResult() As Boolean
            Return r.NextResult()
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return r.GetName(ordinal)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return r.GetValue(ordinal)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Return r.GetValues(values)
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return r.IsDBNull(ordinal)
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Global.System.Type
            Return r.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            ' This gives SQLite's type name for the column, where System.Data.OleDb gives OLE DB
            ' names such as DBTYPE_I4 or DBTYPE_WVARCHAR.
            Return r.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetSchemaTable() As Global.System.Data.DataTable
            Return r.GetSchemaTable()
        End Function

        Public Overrides Function GetEnumerator() As Global.System.Collections.IEnumerator
            Return r.GetEnumerator()
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return r.GetBoolean(ordinal)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return r.GetByte(ordinal)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return r.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return r.GetDateTime(ordinal)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return r.GetDecimal(ordinal)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return r.GetDouble(ordinal)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return r.GetFloat(ordinal)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Global.System.Guid
            Return r.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return r.GetInt16(ordinal)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return r.GetInt32(ordinal)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return r.GetInt64(ordinal)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return r.GetString(ordinal)
        End Function
    End Class

End Namespace
