''' <summary>
''' Tests ISHDBObject and its nested command, transaction, adapter and command-builder classes
''' against SQLite files made by TestData.NewKundenDb. Each test builds an object from an SQLite
''' connection string, drives it through open, query or write calls, and then checks two things: the
''' data read back through a separate connection, and the connection state the object leaves behind.
''' Thrown failures are caught with TestData.Failure, and failures reported to the standard error
''' stream are caught with TestData.ErrorOutput. After myFinalize an object's connection string is
''' empty and its state can no longer be read.
''' </summary>
Public Class ISHDBObjectTests

    ''' <summary>
    ''' Reads through its own getDataContent call, so it sees only what is committed to the file.
    ''' The empty array stands in for the Nothing that getDataContent gives for a table without
    ''' rows.
    ''' </summary>
    Private Shared Function KundenNamen(FileName As String) As IEnumerable(Of String)
        Dim Rows As DataTable = ISHDBConnTools.getDataContent(FileName, "SELECT Name FROM Kunden ORDER BY Id")
        If Rows Is Nothing Then Return New String() {}
        Return Rows.Rows.Cast(Of DataRow).Select(Function(Row) Row("Name").ToString).ToList
    End Function

    <Fact>
    Public Sub getConnection_GivesAClosedCheckedSQLiteObject()
        Dim FileName As String = TestData.NewKundenDb()
        Dim ConnStr As String = ISHDBConnTools.getConnectionStringSQLite(FileName)

        Dim Db As ISHDBObject = ISHDBConnTools.getConnection(ConnStr, True)
        Assert.Equal(ISHDBObject.DBConnType.SQLite, Db.ConnectionType)
        Assert.Equal(ConnectionState.Closed, Db.State)
        Assert.Equal(ConnStr, Db.ConnectionString)
        Db.Open()
        Db.Open()
        Assert.Equal(ConnectionState.Open, Db.State)
        ' DataSource gives the database name of kunden.sqlite without its folder or extension.
        Assert.Equal("kunden", Db.DataSource)
        Db.Close()
        Assert.Equal(ConnectionState.Closed, Db.State)

        Db.myFinalize()
        Assert.Equal("", Db.ConnectionString)
        Assert.Equal("Error accessing DbConnection", Failure(Sub() Db.State.ToString()).Message)
        ' Open wraps the same failure that State throws directly, so the message sits on the inner
        ' exception.
        Assert.Equal("Error accessing DbConnection", Failure(Sub() Db.Open()).InnerException.Message)
    End Sub

    <Fact>
    Public Sub getConnection_ReportsBlankUnknownAndUnopenableConnections()
        Dim Folder As String = NewFolder()
        Dim Results As New List(Of ISHDBObject)
        Dim Messages As String = ErrorOutput(
            Sub()
                Results.Add(ISHDBConnTools.getConnection(" ", True))
                Results.Add(ISHDBConnTools.getConnection("Data Source=" & Path.Combine(Folder, "daten.db"), True))
                Results.Add(ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(Path.Combine(Folder, "fehlt", "daten.sqlite")), True))
            End Sub)

        Assert.Equal(New ISHDBObject() {Nothing, Nothing, Nothing}, Results)
        Assert.Contains("Exclamation: TORTERIO.TORTERIOTools.ISHDBConnTools.getConnection: Kein ConnectionString angegeben", Messages)
        Assert.Contains("Error creating Db-connection ('Data Source=" & Path.Combine(Folder, "daten.db") & "'): Unknown DB-ConnectionType", Messages)
        Assert.Contains("daten.sqlite;Version=3;Legacy Format=True;'): Error accessing DbConnection", Messages)
        ' An ISHDBObject built on an empty string fails with this message by the time Close is
        ' reached.
        Assert.Equal("No ConnectionString applied", Failure(Sub() Call New ISHDBObject("").Close()).Message)
    End Sub

    <Fact>
    Public Sub fillDataSet_AppendsRowsAndKeepsTheConnectionStateOfTheCaller()
        Dim FileName As String = TestData.NewKundenDb("Anna", "Bert")
        Dim Db As New ISHDBObject(ISHDBConnTools.getConnectionStringSQLite(FileName))
        Dim Table As DataTable = Nothing

        Assert.Equal(2, Db.fillDataSet("SELECT * FROM Kunden", Table))
        Assert.Equal(ConnectionState.Closed, Db.State)
        Db.Open()
        Assert.Equal(1, Db.fillDataSet("SELECT * FROM Kunden WHERE Id = 1", Table))
        Assert.Equal(3, Table.Rows.Count)
        Assert.Equal(ConnectionState.Open, Db.State)
        Db.Close()

        Assert.Equal("Daten konnten nicht abgefragt werden (SELECT * FROM Fehlt)", Failure(Sub() Db.fillDataSet("SELECT * FROM Fehlt", Table)).Message)
        Assert.Equal(ConnectionState.Closed, Db.State)
        Db.myFinalize()
    End Sub

    <Fact>
    Public Sub getSchema_ReplacesTheTableWithTheSchemaRows()
        Dim FileName As String = TestData.NewKundenDb()
        Dim Db As New ISHDBObject(ISHDBConnTools.getConnectionStringSQLite(FileName))
        Dim Table As New DataTable("Alt")

        Assert.Equal(1, Db.getSchema("Tables", Table))
        Assert.Equal("Kunden", Table.Rows(0)("TABLE_NAME"))
        Assert.Equal(ConnectionState.Closed, Db.State)
        Db.myFinalize()
    End Sub

    <Fact>
    Public Sub TORTERIODbCommand_ExecuteNonQuery_RewritesAccessSqlForSQLite()
        Dim FileName As String = TestData.NewKundenDb("Anna", "Bert")
        Dim Db As New ISHDBObject(ISHDBConnTools.getConnectionStringSQLite(FileName))
        Db.Open()

        Dim Cmd As New ISHDBObject.TORTERIODbCommand("INSERT INTO Kunden (Id,Aktiv) VALUES (3,True)", Db)
        Assert.Equal(1, Cmd.ExecuteNonQuery())
        Assert.Equal("INSERT INTO Kunden (Id,Aktiv) VALUES (3,1)", Cmd.CommandText)
        Cmd.CommandText = "UPDATE Kunden SET Aktiv=FALSE WHERE Id=1 OR Aktiv = false"
        ' Only Id 1 is set to 0, because every row still has Aktiv 1. The delete then removes that
        ' one row, which leaves Bert and Id 3 with Aktiv 1 for the count of 2.
        Assert.Equal(1, Cmd.ExecuteNonQuery())
        Assert.Equal("UPDATE Kunden SET Aktiv=0 WHERE Id=1 OR Aktiv = false", Cmd.CommandText)
        Cmd.CommandText = "delete * FROM Kunden WHERE Aktiv=0"
        Assert.Equal(1, Cmd.ExecuteNonQuery())
        Assert.Equal("DELETE  FROM Kunden WHERE Aktiv=0", Cmd.CommandText)

        Cmd.CommandText = "SELECT COUNT(*) FROM Kunden WHERE Aktiv = 1"
        Assert.Equal(2L, Cmd.ExecuteScalar())
        Cmd.Dispose()
        Db.myFinalize()
    End Sub

    <Fact>
    Public Sub TORTERIODbTransaction_KeepsCommittedWorkAndRollsBackOnDispose()
        Dim FileName As String = TestData.NewKundenDb("Anna")
        Dim ConnStr As String = ISHDBConnTools.getConnectionStringSQLite(FileName)

        Dim Db As New ISHDBObject(ConnStr)
        Db.Open()
        Dim Trans As ISHDBObject.TORTERIODbTransaction = Db.BeginTransaction()
        Dim Cmd As New ISHDBObject.TORTERIODbCommand("INSERT INTO Kunden (Id, Name) VALUES (2, 'Bert')", Db, Trans)
        Cmd.ExecuteNonQuery()
        Trans.Commit()
        Dim NextTrans As ISHDBObject.TORTERIODbTransaction = Db.BeginTransaction()
        Call New ISHDBObject.TORTERIODbCommand("DELETE FROM Kunden", Db, NextTrans).ExecuteNonQuery()
        NextTrans.Dispose()
        ' Disposing a transaction that was already committed must not undo the commit.
        Trans.Dispose()
        Db.myFinalize()
        Assert.Equal({"Anna", "Bert"}, KundenNamen(FileName))

        Dim Db2 As New ISHDBObject(ConnStr)
        Db2.Open()
        Dim Trans2 As ISHDBObject.TORTERIODbTransaction = Db2.BeginTransaction()
        Dim Cmd2 As New ISHDBObject.TORTERIODbCommand("DELETE FROM Kunden", Db2, Trans2)
        Assert.Equal(2, Cmd2.ExecuteNonQuery())
        Trans2.Dispose()
        ' This command has no transaction and runs after the rollback, so both deleted rows are
        ' counted again.
        Assert.Equal(2L, New ISHDBObject.TORTERIODbCommand("SELECT COUNT(*) FROM Kunden", Db2).ExecuteScalar())
        Db2.myFinalize()
    End Sub

    <Fact>
    Public Sub TORTERIODbAdapter_WritesChangedRowsBackThroughTheCommandBuilder()
        Dim FileName As String = TestData.NewKundenDb("Anna", "Bert", "Carl")
        Dim Db As New ISHDBObject(ISHDBConnTools.getConnectionStringSQLite(FileName))
        Dim Adapter As New ISHDBObject.TORTERIODbAdapter("SELECT * FROM Kunden", Db)
        Dim Builder As New ISHDBObject.TORTERIODbCommandBuilder(Db, Adapter)
        Dim DS As New DataSet

        Assert.Equal(3, Adapter.fill(DS, "Kunden"))
        Dim Table As DataTable = DS.Tables("Kunden")
        Table.Rows(0)("Name") = "Anne"
        Table.Rows(1).Delete()
        ' Values follow the column order Id, Name, Aktiv.
        Table.Rows.Add(4, "Dora", False)
        Assert.Equal(3, Adapter.update(Table))
        Assert.Equal({"Anne", "Carl", "Dora"}, KundenNamen(FileName))
        Db.myFinalize()
    End Sub

End Class
