Imports DLL_Connection
Imports Xunit

'one test for each thing the library does, as a calling program uses clsDB
Public Class UsageTests

    <Fact>
    Public Sub ConnectFromConfig()
        Dim clsConn As clsDB = clsConnect()
        ' ServerAddress comes from Source, and ConnStr carries the Config Port.
        Assert.True(clsConn.bTestConnection())
        Assert.Equal("127.0.0.1", clsConn.ServerAddress)
        Assert.Contains("Server=127.0.0.1;", clsConn.ConnStr)
        Assert.Contains("Port=3307;", clsConn.ConnStr)
        ' LogConnStr names the tcma_log database, where the twin tables live.
        Assert.Contains("Database=tcma_log;", clsConn.LogConnStr)
        clsConn.Dispose()
    End Sub

    <Fact>
    Public Sub QueryIntoDataSet()
        ' No clsDB is kept here; the setup only seeds two rows.
        clsConnect("DELETE FROM key_setting WHERE key_name LIKE 'tq_%'",
                   "INSERT INTO key_setting (key_name, key_header, key_zero) VALUES ('tq_a', 'A', 3), ('tq_b', 'B', 4)")

        ' ORDER BY fixes the row order, which makes the row-index assertions hold.
        Dim clsQuery As New clsDB("SELECT key_name, key_header FROM key_setting WHERE key_name LIKE 'tq_%' ORDER BY key_name")
        Assert.Equal(2, clsQuery.DataTable.Rows.Count)
        Assert.Equal("tq_a", clsQuery.DataTable.Rows(0)("key_name"))
        Assert.Equal("B", clsQuery.DataTable.Rows(1)("key_header"))

        ' After SQL changes, updateDataSet runs it again, and DataView shows the single tq_b row.
        clsQuery.SQL = "SELECT key_name, key_header FROM key_setting WHERE key_name = 'tq_b'"
        clsQuery.updateDataSet()
        Assert.Equal(1, clsQuery.DataView.Count)
        Assert.Equal("tq_b", clsQuery.DataView(0)("key_name"))
    End Sub

    <Fact>
    Public Sub ReadOneValue()
        Dim clsConn As clsDB = clsConnect("DELETE FROM key_setting WHERE key_name LIKE 'tr_%'",
                                          "INSERT INTO key_setting (key_name, key_header) VALUES ('tr_a', 'RA'), ('tr_b', 'RB')")
        ' sExReader returns the column from the first row. Descending order puts tr_b first,
        ' giving RB.
        Assert.Equal("RB", clsConn.sExReader("SELECT key_name, key_header FROM key_setting WHERE key_name LIKE 'tr_%' ORDER BY key_name DESC", "key_header"))
        ' A query with no rows gives an empty string.
        Assert.Equal("", clsConn.sExReader("SELECT key_header FROM key_setting WHERE key_name = 'tr_none'", "key_header"))
    End Sub

    <Fact>
    Public Sub ChangeDataWithAuditLog()
        Dim clsConn As clsDB = clsConnect("DELETE FROM key_setting WHERE key_name = 'tl_a'",
                                          "DELETE FROM tcma_log.key_setting WHERE key_name = 'tl_a'")

        ' Logging defaults to on, so this insert also writes a tcma_log.key_setting row.
        Assert.True(clsConn.bExNonQuery("INSERT INTO key_setting (key_name, key_header, key_dt_format, key_next_no, key_zero) VALUES ('tl_a', 'L', '', 1, 2)"))

        Assert.Equal("L", sValue("SELECT key_header AS v FROM key_setting WHERE key_name = 'tl_a'"))
        Assert.Equal("1", sValue("SELECT COUNT(*) AS v FROM tcma_log.key_setting WHERE key_name = 'tl_a'"))
        ' The log row holds location 7 from Config, the action, the statement text in log_sql and
        ' a log_dt.
        Assert.Equal("7|INSERT|L", sValue("SELECT CONCAT_WS('|', location_id, log_sql_action, key_header) AS v FROM tcma_log.key_setting WHERE key_name = 'tl_a' AND log_sql LIKE 'INSERT INTO key_setting%' AND log_dt IS NOT NULL"))
    End Sub

    <Fact>
    Public Sub CommitTransaction()
        Dim clsConn As clsDB = clsConnect("DELETE FROM key_setting WHERE key_name LIKE 'tc_%'",
                                          "DELETE FROM tcma_log.key_setting WHERE key_name LIKE 'tc_%'")

        ' Both inserts and their two log rows are committed together, which is why both counts
        ' below are 2.
        Assert.True(clsConn.beginTransaction())
        Assert.True(clsConn.bExNonQuery("INSERT INTO key_setting (key_name, key_header) VALUES ('tc_a', 'A')"))
        Assert.True(clsConn.bExNonQuery("INSERT INTO key_setting (key_name, key_header) VALUES ('tc_b', 'B')"))
        Assert.True(clsConn.bCommitTransaction())

        Assert.Equal("2", sValue("SELECT COUNT(*) AS v FROM key_setting WHERE key_name LIKE 'tc_%'"))
        Assert.Equal("2", sValue("SELECT COUNT(*) AS v FROM tcma_log.key_setting WHERE key_name LIKE 'tc_%'"))

        'no server answers on this port
        TestConfig.Write(psPort:="3309")
        Dim clsDown As clsDB = Nothing
        arrBoxCaptions(Sub() clsDown = New clsDB())
        ' With no connection, beginTransaction returns False.
        Assert.False(clsDown.beginTransaction())
    End Sub

    <Fact>
    Public Sub HandOutPrimaryKeys()
        ' Setup creates the key tk_id with header K, no date format, next number 8 and width 4.
        Dim clsConn As clsDB = clsConnect("DELETE FROM key_setting WHERE key_name = 'tk_id'",
                                          "INSERT INTO key_setting (key_name, key_header, key_dt_format, key_next_no, key_zero) VALUES ('tk_id', 'K', '', 8, 4)")

        ' Each call returns the number zero-padded to 4 and then advances it: 8, then 9.
        Assert.Equal("K0008", clsConn.sGetPrimaryKey("tk_id"))
        Assert.Equal("K0009", clsConn.sGetPrimaryKey("tk_id"))
        ' bIncreasePrimaryKey skips one number, so 10 is never handed out and the next key is 11.
        Assert.True(clsConn.bIncreasePrimaryKey("tk_id"))
        Assert.Equal("K0011", clsConn.sGetPrimaryKey("tk_id"))

        ' This finds the row where column key_name equals tk_id in table key_setting.
        Assert.True(clsConn.bHasPrimaryKey("key_setting", "key_name", "tk_id"))
        Assert.False(clsConn.bHasPrimaryKey("key_setting", "key_name", "tk_none"))
    End Sub

    <Fact>
    Public Sub EncryptStrings()
        Dim clsConn As clsDB = clsConnect()
        ' The round trip keeps non-ASCII text intact.
        Dim sEncrypted As String = clsConn.AES_Encrypt("病人 patient 1", "pass")
        Assert.NotEqual("病人 patient 1", sEncrypted)
        Assert.Equal("病人 patient 1", clsConn.AES_Decrypt(sEncrypted, "pass"))
    End Sub

    <Fact>
    Public Sub SwitchSchema()
        Dim clsConn As clsDB = clsConnect("CREATE DATABASE IF NOT EXISTS tsw",
                                          "CREATE TABLE IF NOT EXISTS tsw.t_switch (id INT)",
                                          "DELETE FROM tsw.t_switch")
        ' Setting the schema changes the connection's current database, as DATABASE() confirms.
        Assert.True(clsConn.setDBScheme("tsw"))
        Assert.Equal("tsw", clsConn.sExReader("SELECT DATABASE() AS v", "v"))
        ' A schema that does not exist returns False.
        Assert.False(clsConn.setDBScheme("tsw_none"))

        ' The fourth argument names the schema, so the unqualified t_switch resolves in tsw.
        ' Logging is off.
        Assert.True(clsConn.bExNonQuery("INSERT INTO t_switch (id) VALUES (1)", False, "", "tsw"))
        Assert.Equal("1", sValue("SELECT COUNT(*) AS v FROM tsw.t_switch"))

        'a Config without Location leaves no connection
        TestConfig.Write("1", "", "en")
        Dim clsNoConn As clsDB = Nothing
        arrBoxCaptions(Sub() clsNoConn = New clsDB())
        ' A Config without Location leaves no connection, so switching schema fails.
        Assert.False(clsNoConn.setDBScheme("tsw"))
    End Sub

    <Fact>
    Public Sub RecordErrors()
        Dim sLogFile As String = IO.Path.GetFullPath("Log/error.log")
        If IO.File.Exists(sLogFile) Then IO.File.Delete(sLogFile)

        ' The failed insert returns False and appends an entry to error.log.
        Assert.False(clsConnect().bExNonQuery("INSERT INTO no_such_table (a) VALUES (1)", False))

        Dim sEntry As String = IO.File.ReadAllText(sLogFile)
        Assert.Contains("no_such_table", sEntry)
        Assert.Contains("SQL: INSERT INTO no_such_table (a) VALUES (1)", sEntry)
        ' " at " comes from the stack trace written after the message.
        Assert.Contains(" at ", sEntry)
    End Sub

End Class
