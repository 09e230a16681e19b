Public Class SqlTests

    <Fact>
    Public Sub SqlConnexion_WritesAndReadsStringsBoolsDates_ReportsUnknownColumn()
        Dim env = Function(n As String) Environment.GetEnvironmentVariable("SELTEREN_TEST_DB_" & n)
        Dim sql As New SelteRen_SqlConnexion(env("NAME"), env("HOST"), env("USER"), env("PASSWORD"))
        Dim err As String = ""
        ' Checked first: a failing WriteDataBase here always opens a message box.
        sql.ReadDataBase("SELECT 1 AS one", "one", err)
        Assert.True(err = "", err)
        sql.WriteDataBase("DROP TABLE IF EXISTS dordano_t", False)
        sql.WriteDataBase("CREATE TABLE dordano_t (name VARCHAR(9), ok BOOL, d DATETIME)", False)
        Assert.Equal(2, sql.WriteDataBase("INSERT INTO dordano_t VALUES ('a', 1, '2024-01-02 03:04:05'), ('b', 0, '2025-06-07')", False))
        Const q As String = "SELECT * FROM dordano_t ORDER BY name"
        Assert.Equal({"a", "b"}, sql.ReadDataBase(q, "name", err))
        Assert.Equal({True, False}, sql.ReadDataBaseBool(q, "ok", err))
        Assert.Equal({#2024-01-02 03:04:05#, #2025-06-07#}, sql.ReadDataBaseDate(q, "d", err))
        Assert.Null(err)

        err = "before"
        Assert.Empty(sql.ReadDataBase(q, "nope", err))
        Assert.StartsWith("before" & vbCrLf & "Error with SQL function ReadDatabase(): ", err)
        Assert.Empty(sql.ReadDataBaseBool(q, "nope", err))
        Assert.StartsWith(vbCrLf & "Error with SQL function ReadDatabaseBool(): ", err)
        err = "before"
        Assert.Empty(sql.ReadDataBaseDate(q, "nope", err))
        Assert.StartsWith(vbCrLf & "Error with SQL function ReadDatabaseDate(): ", err)
        sql.WriteDataBase("DROP TABLE dordano_t", False)
    End Sub

End Class
