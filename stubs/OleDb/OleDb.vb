' Stand-in for System.Data.OleDb and the Access database engine behind it, which work on Windows
' alone. It opens the file named by the connection string's Data Source as a SQLite database
' through Microsoft.Data.Sqlite and serves the Access SQL that DBCast sends. Only the members that
' DBCast and its tests call are here.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace System.Data.OleDb

    ''' <summary>OLE DB's type codes, with their own numeric values.</summary>
    Public Enum OleDbType
        Empty = 0
        SmallInt = 2
        [Integer] = 3
        [Double] = 5
        Currency = 6
        [Date] = 7
        [Boolean] = 11
        [Decimal] = 14
        BigInt = 20
        Binary = 128
        [Char] = 129
        DBDate = 133
        VarChar = 200
        VarBinary = 204
    End Enum

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(connStr As String)
            Dim parts As New DbConnectionStringBuilder() With {.ConnectionString = connStr}
            ' Only Data Source is read; the Provider and every other key are ignored, whereas the
            ' real OleDbConnection hands the string to the named OLE DB provider.
            Inner = New SqliteConnection(New SqliteConnectionStringBuilder() With {.DataSource = CStr(parts("Data Source"))}.ToString())
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        ''' <summary>Opens the file and gives SQLite the Access functions that it lacks.</summary>
        Public Sub Open()
            ' With Microsoft.Data.Sqlite's default mode, a Data Source that names a file which
            ' does not exist is created empty, whereas the Access engine throws.
            Inner.Open()
            Inner.CreateFunction(Of Object, Boolean)("IsNumeric", Function(v) IsNumeric(v))
            Inner.CreateFunction(Of Object, Double)("CDbl", Function(v) CDbl(v))
            Inner.CreateFunction(Of Object, Double)("CCur", Function(v) Math.Round(CDbl(v), 4))
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly inner As SqliteCommand

        ''' <summary>Access's SELECT TOP n ... is sent to SQLite as SELECT ... LIMIT n.</summary>
        Public Sub New(sql As String, conn As OleDbConnection)
            ' The real OleDbCommand sends the text unchanged and leaves TOP to the Access engine.
            sql = Regex.Replace(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            inner = New SqliteCommand(sql, conn.Inner)
        End Sub

        Public Function ExecuteReader(Optional behavior As CommandBehavior = CommandBehavior.Default) As OleDbDataReader
            Return New OleDbDataReader(inner.ExecuteReader(behavior))
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return inner.ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly inner As SqliteDataReader

        Friend Sub New(reader As SqliteDataReader)
            inner = reader
        End Sub

        Public Function Read() As Boolean
            Return inner.Read()
        End Function

        Default Public ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return inner.GetValue(ordinal)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return inner(name)
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return inner.FieldCount
            End Get
        End Property

        Public Function GetName(ordinal As Integer) As String
            Return inner.GetName(ordinal)
        End Function

        Public Function GetValue(ordinal As Integer) As Object
            Return inner.GetValue(ordinal)
        End Function

        ''' <summary>A row per column, with its name and the OleDbType read off its declared type.</summary>
        Public Function GetSchemaTable() As DataTable
            ' Only ColumnName and ProviderType are filled, unlike the real schema table, which
            ' also carries columns such as ColumnSize and DataType.
            Dim schema As New DataTable()
            schema.Columns.Add("ColumnName", GetType(String))
            schema.Columns.Add("ProviderType", GetType(Integer))
            For i As Integer = 0 To inner.FieldCount - 1
                schema.Rows.Add(inner.GetName(i), CInt(ProviderType(inner.GetDataTypeName(i))))
            Next
            Return schema
        End Function

        Private Shared Function ProviderType(declared As String) As OleDbType
            Select Case Regex.Replace(declared.ToUpperInvariant(), "\s*\(.*$", "")
                Case "TEXT", "VARCHAR" : Return OleDbType.VarChar
                Case "CHAR" : Return OleDbType.Char
                Case "DOUBLE", "REAL", "FLOAT" : Return OleDbType.Double
                Case "CURRENCY", "MONEY" : Return OleDbType.Currency
                Case "INTEGER", "INT", "LONG" : Return OleDbType.Integer
                Case "SMALLINT", "SHORT" : Return OleDbType.SmallInt
                Case "BIGINT" : Return OleDbType.BigInt
                Case "DECIMAL", "NUMERIC" : Return OleDbType.Decimal
                Case "DATE", "DATETIME" : Return OleDbType.Date
                Case "YESNO", "BIT", "BOOLEAN" : Return OleDbType.Boolean
                Case "BINARY" : Return OleDbType.Binary
                Case "VARBINARY", "BLOB", "OLEOBJECT" : Return OleDbType.VarBinary
            End Select
            Return OleDbType.Empty
        End Function

        Public Sub Close()
            inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            inner.Dispose()
        End Sub
    End Class

End Namespace
