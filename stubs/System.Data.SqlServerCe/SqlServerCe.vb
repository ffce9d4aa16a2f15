' Stand-in for SQL Server Compact (System.Data.SqlServerCe), a Windows-only engine that no
' registry here serves. An .sdf file is an SQLite database file: each class hands its work to
' System.Data.SQLite. Only the members that TORTERIO Tools calls are here.
Imports System.Data.Common
Imports System.Data.SQLite

Public Class SqlCeConnection
    Friend ReadOnly pDataSource As String
    Friend ReadOnly pSQLiteConn As SQLiteConnection

    ''' <summary>
    ''' Only the Data Source of the SQL CE connection string is used; its other keys are left aside.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        Dim CeConnStr As New DbConnectionStringBuilder()
        CeConnStr.ConnectionString = connectionString
        Dim SQLiteConnStr As New SQLiteConnectionStringBuilder()
        pDataSource = CStr(CeConnStr("Data Source"))
        SQLiteConnStr.DataSource = pDataSource
        pSQLiteConn = New SQLiteConnection(SQLiteConnStr.ConnectionString)
    End Sub

    Public ReadOnly Property State() As ConnectionState
        Get
            Return pSQLiteConn.State
        End Get
    End Property

    Public Sub Open()
        pSQLiteConn.Open()
    End Sub

    Public Sub Close()
        pSQLiteConn.Close()
    End Sub

    Public Sub Dispose()
        pSQLiteConn.Dispose()
    End Sub
End Class

Public Class SqlCeEngine
    Private ReadOnly pConnection As SqlCeConnection

    Public Sub New(ByVal connectionString As String)
        pConnection = New SqlCeConnection(connectionString)
    End Sub

    ''' <summary>
    ''' Creates the empty database file named by the connection string's Data Source.
    ''' </summary>
    Public Sub CreateDatabase()
        SQLiteConnection.CreateFile(pConnection.pDataSource)
    End Sub

    Public Sub Dispose()
        pConnection.Dispose()
    End Sub
End Class

Public Class SqlCeCommand
    Private ReadOnly pSQLiteCommand As New SQLiteCommand()
    Private pConnection As SqlCeConnection = Nothing

    Public Property CommandType() As CommandType
        Get
            Return pSQLiteCommand.CommandType
        End Get
        Set(ByVal value As CommandType)
            pSQLiteCommand.CommandType = value
        End Set
    End Property

    Public Property CommandText() As String
        Get
            Return pSQLiteCommand.CommandText
        End Get
        Set(ByVal value As String)
            pSQLiteCommand.CommandText = value
        End Set
    End Property

    Public ReadOnly Property Parameters() As SQLiteParameterCollection
        Get
            Return pSQLiteCommand.Parameters
        End Get
    End Property

    Public Property Connection() As SqlCeConnection
        Get
            Return pConnection
        End Get
        Set(ByVal value As SqlCeConnection)
            pConnection = value
            pSQLiteCommand.Connection = value.pSQLiteConn
        End Set
    End Property

    Public Function ExecuteNonQuery() As Integer
        Return pSQLiteCommand.ExecuteNonQuery()
    End Function
End Class
