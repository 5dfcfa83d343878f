' Stand-in for Oracle's Oracle.ManagedDataAccess.Client, which no registry serves for .NET Framework,
' and for an Oracle server, which can't be had here. Its three classes hand the work on to
' System.Data.Odbc, so the connection string is an ODBC one (MariaDB's driver here); Oracle's
' catalogue view TAB comes from stubs/catalog.sql.
Imports System.Data.Common
Imports System.Data.Odbc

Public Class OracleConnection
    Inherits DbConnection
    Friend ReadOnly Odbc As New OdbcConnection

    Public Overrides Property ConnectionString As String
        Get
            Return Odbc.ConnectionString
        End Get
        Set(value As String)
            Odbc.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Odbc.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Odbc.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Odbc.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Odbc.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Odbc.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Close()
        Odbc.Close()
    End Sub

    Public Overrides Sub Open()
        Odbc.Open()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        ' Hands back the OdbcTransaction itself, where Oracle's provider gives an
        ' OracleTransaction; the DbTransaction setter on OracleCommand casts it back to
        ' OdbcTransaction.
        Return Odbc.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New OracleCommand("", Me)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Odbc.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class OracleCommand
    Inherits DbCommand
    Private ReadOnly Odbc As New OdbcCommand
    Private Conn As OracleConnection

    Public Sub New(commandText As String, connection As OracleConnection)
        Odbc.CommandText = commandText
        DbConnection = connection
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return Odbc.CommandText
        End Get
        Set(value As String)
            Odbc.CommandText = value
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Odbc.CommandTimeout
        End Get
        Set(value As Integer)
            Odbc.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return Odbc.CommandType
        End Get
        Set(value As CommandType)
            Odbc.CommandType = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return Odbc.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            Odbc.UpdatedRowSource = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean
        Get
            Return Odbc.DesignTimeVisible
        End Get
        Set(value As Boolean)
            Odbc.DesignTimeVisible = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return Conn
        End Get
        Set(value As DbConnection)
            Conn = DirectCast(value, OracleConnection)
            Odbc.Connection = If(Conn Is Nothing, Nothing, Conn.Odbc)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return Odbc.Transaction
        End Get
        Set(value As DbTransaction)
            Odbc.Transaction = DirectCast(value, OdbcTransaction)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Odbc.Parameters
        End Get
    End Property

    Public Overrides Sub Cancel()
        Odbc.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        Odbc.Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        ' Parameters are OdbcParameter objects, bound by position to ? marks as ODBC requires, not
        ' OracleParameter objects bound to :name marks as in Oracle's provider.
        Return Odbc.CreateParameter()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        ' Gives an OdbcDataReader, where Oracle's provider gives an OracleDataReader.
        Return Odbc.ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Odbc.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Odbc.ExecuteScalar()
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Odbc.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class OracleDataAdapter
    Inherits DbDataAdapter

    ''' <summary>
    ''' Only this constructor exists here, while Oracle's OracleDataAdapter also has a parameterless
    ''' one and others.
    ''' </summary>
    Public Sub New(selectCommandText As String, selectConnection As OracleConnection)
        SelectCommand = New OracleCommand(selectCommandText, selectConnection)
    End Sub
End Class
