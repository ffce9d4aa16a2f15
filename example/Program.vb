''' <summary>
''' Uses TORTERIO Tools as a caller would: creates a SQLite database in the folder given on the
''' command line, writes a few rows through ISHDBObject and reads them back.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("Usage: TORTERIOToolsExample <folder>")
            Return 2
        End If
        Dim FileName As String = Path.Combine(args(0), "kunden.sqlite")
        If Not ISHDBConnTools.createSQLiteDB(FileName, True) Then Return 1
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False, , , True))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Name", DbType.String, False, 40))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Umsatz", DbType.Decimal, True, 10, 2))
        If Not ISHDBConnTools.createSQLiteTable(FileName, "Kunden", Cols) Then Return 1

        ' The rows go in through the adapter; the command builder writes the INSERT with parameters.
        Dim Db As ISHDBObject = ISHDBConnTools.getConnection(ISHDBConnTools.getConnectionStringSQLite(FileName), True)
        If Db Is Nothing Then Return 1
        Dim Adapter As New ISHDBObject.TORTERIODbAdapter("SELECT * FROM Kunden", Db)
        Dim Builder As New ISHDBObject.TORTERIODbCommandBuilder(Db, Adapter)
        Dim DS As New DataSet
        Adapter.fill(DS, "Kunden")
        DS.Tables("Kunden").Rows.Add(1, "Anna Berger", 1250.5D)
        DS.Tables("Kunden").Rows.Add(2, "Bernd Claus", 980D)
        DS.Tables("Kunden").Rows.Add(3, "Clara Dorn", 75.25D)
        Console.WriteLine("Rows written: " & Adapter.update(DS.Tables("Kunden")))
        Db.myFinalize()

        Dim Rows As DataTable = ISHDBConnTools.getDataContent(FileName, "SELECT Id, Name, Umsatz FROM Kunden ORDER BY Id")
        If Rows Is Nothing Then Return 1
        For Each Row As DataRow In Rows.Rows
            Console.WriteLine(Row("Id") & "  " & Row("Name") & "  " & Row("Umsatz"))
        Next
        Return 0
    End Function

End Module
