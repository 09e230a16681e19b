''' <summary>
''' The SQL access of 001, 004 and 005: linked into the three test projects, each importing its own
''' part's SelteRen namespace.
''' </summary>
Public Class SqlTests

    <Fact>
    Public Sub SqlConnexion_WritesAndReadsStringsBoolsDates_ReportsUnknownColumn()
        ' The name, host, user and password come from the SELTEREN_TEST_DB_* environment
        ' variables, so the test needs a reachable server configured that way.
        Dim env = Function(n As String) Environment.GetEnvironmentVariable("SELTEREN_TEST_DB_" & n)
        Dim sql As New SelteRen_SqlConnexion(env("NAME"), env("HOST"), env("USER"), env("PASSWORD"))
        Dim err As String = ""
        sql.ReadDataBase("SELECT 1 AS one", "one", err)
        Assert.True(err = "", err)
        ' The table is named after the test assembly, with dots replaced, so each test project
        ' that links this file writes to its own table.
        Dim t As String = GetType(SqlTests).Assembly.GetName().Name.Replace(".", "_")
        sql.WriteDataBase("DROP TABLE IF EXISTS " & t, True)
        sql.WriteDataBase("CREATE TABLE " & t & " (name VARCHAR(9), ok BOOL, d DATETIME)", True)
        ' WriteDataBase returns the number of affected rows: 2 for the two inserted rows.
        Assert.Equal(2, sql.WriteDataBase("INSERT INTO " & t & " VALUES ('a', 1, '2024-01-02 03:04:05'), ('b', 0, '2025-06-07')", True))
        Dim q As String = "SELECT * FROM " & t & " ORDER BY name"
        Assert.Equal({"a", "b"}, sql.ReadDataBase(q, "name", err))
        Assert.Equal({True, False}, sql.ReadDataBaseBool(q, "ok", err))
        Assert.Equal({#2024-01-02 03:04:05#, #2025-06-07#}, sql.ReadDataBaseDate(q, "d", err))
        ' The successful typed reads leave err as Nothing, not the empty string it held before.
        Assert.Null(err)

        ' ReadDataBase appends its message after any existing text plus vbCrLf. The Bool and Date
        ' variants replace err with a message starting at vbCrLf, so "before" is lost. All three
        ' return an empty list.
        err = "before"
        Assert.Empty(sql.ReadDataBase(q, "nope", err))
        Assert.StartsWith("before" & vbCrLf & "Error with SQL function ReadDatabase(): ", err)
        Assert.Empty(sql.ReadDataBaseBool(q, "nope", err))
        Assert.StartsWith(vbCrLf & "Error with SQL function ReadDatabaseBool(): ", err)
        err = "before"
        Assert.Empty(sql.ReadDataBaseDate(q, "nope", err))
        Assert.StartsWith(vbCrLf & "Error with SQL function ReadDatabaseDate(): ", err)
        ' A failed write returns 0 rows instead of throwing.
        Assert.Equal(0, sql.WriteDataBase("INSERT INTO " & t & " (nope) VALUES (1)", True))

        ' A failed call gives its connection back: with a pool of one, each next call still gets it.
        sql.ConnexionSql &= ";Max Pool Size=1"
        sql.WriteDataBase("INSERT INTO " & t & " (nope) VALUES (1)", True)
        err = ""
        sql.ReadDataBase(q, "nope", err)
        Assert.Contains("nope", err)
        sql.ReadDataBaseBool(q, "nope", err)
        Assert.Contains("nope", err)
        sql.ReadDataBaseDate(q, "nope", err)
        Assert.Contains("nope", err)
        ' After every failure path has run against a pool of one, this successful read shows the
        ' single connection is still available.
        Assert.Equal({"a", "b"}, sql.ReadDataBase(q, "name", err))
        sql.WriteDataBase("DROP TABLE " & t, True)
    End Sub

End Class
