Imports System.Data.SQLite

' Console.Error is caught by some tests, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Temporary folders and SQLite files for the tests, made through the library's own calls.
''' </summary>
Friend Module TestData

    Friend Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "torterio-tests-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' A new file kunden.sqlite in a new folder, with the table Kunden ([Id] Int32 primary key,
    ''' [Name] CHAR(20), [Aktiv] Boolean) and one row per name, Id counting from 1.
    ''' </summary>
    Friend Function NewKundenDb(ParamArray Names() As String) As String
        Dim FileName As String = Path.Combine(NewFolder(), "kunden.sqlite")
        Dim Cols As New Collection
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Id", DbType.Int32, False, , , True))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Name", DbType.String, True, 20))
        Cols.Add(New ISHDBConnTools.SQLiteColumn("Aktiv", DbType.Boolean, True))
        Assert.True(ISHDBConnTools.createSQLiteDB(FileName, False))
        Assert.True(ISHDBConnTools.createSQLiteTable(FileName, "Kunden", Cols))
        For i As Integer = 0 To Names.Length - 1
            Execute(FileName, "INSERT INTO Kunden (Id, Name, Aktiv) VALUES (@Id, @Name, 1)", i + 1, Names(i))
        Next
        Return FileName
    End Function

    ''' <summary>
    ''' Runs SqlStr on its own connection, the values given as @Id and @Name, and returns the first
    ''' column of the first row.
    ''' </summary>
    Friend Function Execute(FileName As String, SqlStr As String, Optional Id As Integer = 0, Optional Name As String = "") As Object
        Using Conn As New SQLiteConnection(ISHDBConnTools.getConnectionStringSQLite(FileName))
            Conn.Open()
            Using Cmd As New SQLiteCommand(SqlStr, Conn)
                Cmd.Parameters.AddWithValue("@Id", Id)
                Cmd.Parameters.AddWithValue("@Name", Name)
                Return Cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs Action and returns the exception that it threw, Nothing for none. It is caught as a
    ''' Visual Basic caller catches it: the library's Catch blocks that rethrow leave Err set, and
    ''' only a Visual Basic Catch clears it again (ISHDBObject.fillDataSet reads Err.Number).
    ''' </summary>
    Friend Function Failure(Action As Action) As Exception
        Try
            Action()
        Catch ex As Exception
            Return ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs Action with the standard error stream caught and returns what it wrote there.
    ''' </summary>
    Friend Function ErrorOutput(Action As Action) As String
        Dim OldError As TextWriter = Console.Error
        Dim Caught As New StringWriter
        Console.SetError(Caught)
        Try
            Action()
        Finally
            Console.SetError(OldError)
        End Try
        Return Caught.ToString
    End Function

End Module
