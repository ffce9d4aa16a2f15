Imports System.Data.SQLite

''' <summary>
''' Runs the shared ISHDBConnTools helpers against real files made per test in fresh temporary
''' folders. Results are read back through TestData.Execute, and the standard error output is caught
''' wherever a failure is expected to be reported rather than thrown.
''' </summary>
Public Class ISHDBConnToolsTests

    <Fact>
    Public Sub MDBFileToOLEConnectionString_GivesJetStringOnlyForExistingMdbFile()
        Dim Folder As String = NewFolder()
        Dim MdbFile As String = Path.Combine(Folder, "daten.MDB")
        Dim TxtFile As String = Path.Combine(Folder, "daten.txt")
        File.WriteAllText(MdbFile, "")
        File.WriteAllText(TxtFile, "")

        Dim ConnStr As String = ISHDBConnTools.MDBFileToOLEConnectionString(MdbFile)
        ' StartsWith is used because only the provider, user and data source part is fixed;
        ' whatever follows is left unchecked.
        Assert.StartsWith("Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" & MdbFile & ";", ConnStr)
        Assert.Equal("", ISHDBConnTools.MDBFileToOLEConnectionString(Path.Combine(Folder, "fehlt.mdb")))
        Assert.Equal("", ISHDBConnTools.MDBFileToOLEConnectionString(TxtFile))
        Assert.Equal("", ISHDBConnTools.MDBFileToOLEConnectionString("  "))
    End Sub

    <Fact>
    Public Sub SQLiteConnectionStrings_CheckFileAndExtensionOnlyInSQLiteFileToOLEConnectionString()
        Dim Folder As String = NewFolder()
        Dim SQLiteFile As String = Path.Combine(Folder, "daten.SQLite")
        Dim DbFile As String = Path.Combine(Folder, "daten.db")
        File.WriteAllText(SQLiteFile, "")
        File.WriteAllText(DbFile, "")

        Assert.Equal("Data Source=" & SQLiteFile & ";Version=3;Legacy Format=True;", ISHDBConnTools.SQLiteFileToOLEConnectionString(SQLiteFile))
        Assert.Equal("", ISHDBConnTools.SQLiteFileToOLEConnectionString(DbFile))
        Assert.Equal("", ISHDBConnTools.SQLiteFileToOLEConnectionString(Path.Combine(Folder, "fehlt.sqlite")))
        Assert.Equal("Data Source=" & DbFile & ";Version=3;Legacy Format=True;", ISHDBConnTools.getConnectionStringSQLite(DbFile))
    End Sub

    <Fact>
    Public Sub createSQLiteDB_MakesFoldersAndKeepsAnExistingFileUnlessOverwrite()
        Dim FileName As String = Path.Combine(NewFolder(), "neu", "tiefer", "daten.sqlite")
        Assert.True(ISHDBConnTools.createSQLiteDB(FileName, False))
        Assert.True(File.Exists(FileName))
        ' The table Alt marks the old file, so its count in sqlite_master shows whether the file
        ' was kept (1) or replaced (0).
        TestData.Execute(FileName, "CREATE TABLE Alt (Id INTEGER)")

        Dim Result As Boolean = True
        ' Result starts as True, so the following assertion can only pass if the call inside the
        ' lambda really returned False.
        Dim Messages As String = ErrorOutput(Sub() Result = ISHDBConnTools.createSQLiteDB(FileName, False))
        Assert.False(Result)
        ' MessageAdd joins type, source and message with ": ". Contains leaves room for an error
        ' description after them.
        Assert.Contains("Exclamation: TORTERIO.TORTERIOTools.ISHDBConnTools.createSQLiteDB: Error creating SQLite-DB ('" & FileName & "'), File allready exists", Messages)
        Assert.Equal(1L, TestData.Execute(FileName, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Alt'"))

        Assert.True(ISHDBConnTools.createSQLiteDB(FileName, True))
        Assert.Equal(0L, TestData.Execute(FileName, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Alt'"))
    End Sub

    <Fact>
    Public Sub createSQLiteTable_BuildsEachColumnFromItsDescription()
        Dim FileName As String = Path.Combine(NewFolder(), "artikel.sqlite")
        ISHDBConnTools.createSQLiteDB(FileName, False)
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False, , , True))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Name", DbType.String, True, 40))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Price", DbType.Decimal, False, 10, 2))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Note", DbType.String, True, -1, 5))

        Assert.True(ISHDBConnTools.createSQLiteTable(FileName, "Artikel", Cols))
        ' sqlite_master keeps each CREATE statement as it was run, so the generated SQL can be
        ' compared whole.
        Assert.Equal("CREATE TABLE [Artikel] ([Id] Int32 NOT NULL PRIMARY KEY, [Name] CHAR(40), [Price] Decimal(10, 2) NOT NULL, [Note] CHAR)",
                     TestData.Execute(FileName, "SELECT sql FROM sqlite_master WHERE name = 'Artikel'"))
    End Sub

    <Fact>
    Public Sub createSQLiteTable_ReportsMissingFileMissingColumnsAndFailedStatement()
        Dim FileName As String = TestData.NewKundenDb()
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False))
        Dim Results As New List(Of Boolean)
        Dim Messages As String = ErrorOutput(
            Sub()
                Results.Add(ISHDBConnTools.createSQLiteTable(FileName & ".fehlt", "Neu", Cols))
                Results.Add(ISHDBConnTools.createSQLiteTable(FileName, "Neu", New Collection))
                Results.Add(ISHDBConnTools.createSQLiteTable(FileName, "Kunden", Cols))
            End Sub)

        Assert.Equal({False, False, False}, Results)
        Assert.Contains("File does not exist.", Messages)
        Assert.Contains("keine Tabellenstruktur angegeben.", Messages)
        Assert.Contains("Error creating SQLite-DB Table ('" & FileName & "'): ", Messages)
        ' None of the three calls may leave a table named Neu behind.
        Assert.Equal(0L, TestData.Execute(FileName, "SELECT COUNT(*) FROM sqlite_master WHERE name = 'Neu'"))
    End Sub

    <Fact>
    Public Sub getDataContent_ReturnsRowsAndNothingForAnEmptyResultOrAnError()
        Dim FileName As String = TestData.NewKundenDb("Anna", "Bert")

        Dim Rows As DataTable = ISHDBConnTools.getDataContent(FileName, "SELECT Name FROM Kunden ORDER BY Id")
        Assert.Equal({"Anna", "Bert"}, Rows.Rows.Cast(Of DataRow).Select(Function(Row) Row("Name").ToString))
        Assert.Null(ISHDBConnTools.getDataContent(FileName, "SELECT Name FROM Kunden WHERE Id > 2"))
        Dim Messages As String = ErrorOutput(Sub() Assert.Null(ISHDBConnTools.getDataContent(FileName, "SELECT Name FROM Fehlt")))
        Assert.Contains("Error getting Database-Content ('SELECT Name FROM Fehlt')", Messages)
    End Sub

    <Fact>
    Public Sub DSFillFromSqlStr_SQLiteConnection_ReplacesOrAppendsTheTable()
        Dim FileName As String = TestData.NewKundenDb("Anna", "Bert")
        Dim Conn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(FileName))
        Dim DS As New DataSet

        Assert.Equal(2, ISHDBConnTools.DSFillFromSqlStr(Conn, DS, "SELECT * FROM Kunden", "K"))
        Assert.Equal(1, ISHDBConnTools.DSFillFromSqlStr(Conn, DS, "SELECT * FROM Kunden WHERE Id = 1", "K", False))
        Assert.Equal(3, DS.Tables("K").Rows.Count)
        Assert.Equal(1, ISHDBConnTools.DSFillFromSqlStr(Conn, DS, "SELECT * FROM Kunden WHERE Id = 2", "K"))
        Assert.Equal(1, DS.Tables("K").Rows.Count)
        ' A failing query gives -1, and the report names the target table K, not the SQL.
        Dim Messages As String = ErrorOutput(Sub() Assert.Equal(-1, ISHDBConnTools.DSFillFromSqlStr(Conn, DS, "SELECT * FROM Fehlt", "K")))
        Assert.Contains("Daten konnten nicht aus DB-Tabelle (K) in Speicher geladen werden", Messages)
        Conn.Dispose()
    End Sub

    <Fact>
    Public Sub DSFillFromSqlStr_ISHDBObject_ReplacesOrAppendsTheTable()
        Dim FileName As String = TestData.NewKundenDb("Anna", "Bert")
        Dim Db As ISHDBObject = ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(FileName), True)
        Dim DS As New DataSet

        Assert.Equal(2, ISHDBConnTools.DSFillFromSqlStr(Db, DS, "SELECT * FROM Kunden", "K"))
        Assert.Equal(2, ISHDBConnTools.DSFillFromSqlStr(Db, DS, "SELECT * FROM Kunden", "K", False))
        Assert.Equal(4, DS.Tables("K").Rows.Count)
        Assert.Equal(1, ISHDBConnTools.DSFillFromSqlStr(Db, DS, "SELECT * FROM Kunden WHERE Id = 2", "K"))
        Assert.Equal("Bert", DS.Tables("K").Rows(0)("Name"))
        Dim Messages As String = ErrorOutput(Sub() Assert.Equal(-1, ISHDBConnTools.DSFillFromSqlStr(Db, DS, "SELECT * FROM Fehlt", "K")))
        Assert.Contains("Daten konnten nicht aus DB-Tabelle (K) in Speicher geladen werden", Messages)
        Db.myFinalize()
    End Sub

    <Fact>
    Public Sub DSFillFromSqlStr_ReturnsMinusOneForInvalidArguments()
        Dim FileName As String = TestData.NewKundenDb("Anna")
        Dim Conn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(FileName))
        Dim Db As ISHDBObject = ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(FileName), True)
        Dim NoDb As ISHDBObject = Nothing
        Dim DS As New DataSet
        Dim NoDS As DataSet = Nothing

        Dim Results As New List(Of Integer)
        Dim Messages As String = ErrorOutput(
            Sub()
                Results.Add(ISHDBConnTools.DSFillFromSqlStr(Conn, NoDS, "SELECT * FROM Kunden", "K"))
                Results.Add(ISHDBConnTools.DSFillFromSqlStr(Conn, DS, " ", "K"))
                Results.Add(ISHDBConnTools.DSFillFromSqlStr(Db, DS, "SELECT * FROM Kunden", ""))
                Results.Add(ISHDBConnTools.DSFillFromSqlStr(NoDb, DS, "SELECT * FROM Kunden", "K"))
            End Sub)

        Assert.Equal({-1, -1, -1, -1}, Results)
        ' Only the ISHDBObject overload reports invalid arguments.
        Assert.Equal(2, Split(Messages, "Exclamation: OOCCfgMain.DSFillFromSqlStr: Aufruf mit ungültigen Parametern").Length - 1)
        ' No rejected call may add a table to the DataSet, not even the one with a valid
        ' connection and query.
        Assert.Equal(0, DS.Tables.Count)
        Conn.Dispose()
        Db.myFinalize()
    End Sub

    <Fact>
    Public Sub convertMdbToSdf_Database_ReportsAMissingMdbFileAndCreatesNoSdfFile()
        Dim Folder As String = NewFolder()
        Dim MdbFile As String = Path.Combine(Folder, "fehlt.mdb")
        Dim SdfFile As String = Path.Combine(Folder, "ziel.sdf")

        Dim Result As Exception = ISHDBConnTools.convertMdbToSdf_Database(MdbFile, SdfFile, True)
        Assert.Equal("File '" & MdbFile & "' does not exist", Result.Message)
        Assert.False(File.Exists(SdfFile))
    End Sub

End Class
