Imports GalleVo.SelteRen
Imports Xunit

Public Class SqlTests

    <Fact>
    Public Sub SqlConnexion_WritesAndReadsStringsBoolsDates_ReportsUnknownColumn()
        Dim env = Function(n As String) Environment.GetEnvironmentVariable("SELTEREN_TEST_DB_" & n)
        Dim sql As New SelteRen_SqlConnexion(env("NAME"), env("HOST"), env("USER"), env("PASSWORD"))
        Dim err As String = ""
        sql.WriteDataBase("DROP TABLE IF EXISTS gallevo_t", True)
        sql.WriteDataBase("CREATE TABLE gallevo_t (name VARCHAR(9), ok BOOL, d DATETIME)", True)
        Assert.Equal(2, sql.WriteDataBase("INSERT INTO gallevo_t VALUES ('a', 1, '2024-01-02 03:04:05'), ('b', 0, '2025-06-07')", True))
        Const q As String = "SELECT * FROM gallevo_t ORDER BY name"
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
        Assert.Equal(0, sql.WriteDataBase("INSERT INTO gallevo_t (nope) VALUES (1)", True))
        sql.WriteDataBase("DROP TABLE gallevo_t", True)
    End Sub

End Class
