Imports DLL_Connection
Imports Xunit

'transactions, keys, connection settings, errors and encryption: the rules under those uses
Public Class RuleTests

    <Fact>
    Public Sub RollbackKeepsNoRowAndNoLogRow()
        Dim clsConn As clsDB = clsConnect("CREATE TABLE IF NOT EXISTS roll_back (id INT)",
                                          "CREATE TABLE IF NOT EXISTS tcma_log.roll_back (id INT, location_id VARCHAR(20), log_sql_action VARCHAR(10), log_sql TEXT, log_dt DATETIME)",
                                          "DELETE FROM roll_back", "DELETE FROM tcma_log.roll_back")

        ' The insert and its log row both happen inside the transaction.
        clsConn.beginTransaction()
        Assert.True(clsConn.bExNonQuery("INSERT INTO roll_back (id) VALUES (1)"))
        Assert.True(clsConn.bRollBackTransaction())

        ' Both counts are 0, so the rollback undid the log row together with the data row.
        Assert.Equal("0", sValue("SELECT COUNT(*) AS v FROM roll_back"))
        Assert.Equal("0", sValue("SELECT COUNT(*) AS v FROM tcma_log.roll_back"))
        ' Once rolled back, no transaction remains open, so commit and a second rollback both
        ' return False.
        Assert.False(clsConn.bCommitTransaction())
        Assert.False(clsConn.bRollBackTransaction())
    End Sub

    <Fact>
    Public Sub DatedKeyRestartsUntilItsPrefixIsUsed()
        ' Setup creates the key reg_id with header R, format yyyyMMdd, next number 5 and width 3.
        Dim clsConn As clsDB = clsConnect("CREATE TABLE IF NOT EXISTS registration (reg_id VARCHAR(30))",
                                          "DELETE FROM registration",
                                          "DELETE FROM key_setting WHERE key_name = 'reg_id'",
                                          "INSERT INTO key_setting (key_name, key_header, key_dt_format, key_next_no, key_zero) VALUES ('reg_id', 'R', 'yyyyMMdd', 5, 3)")
        ' The expected prefix is built the same way as the key: header followed by today's date.
        Dim sPrefix As String = "R" & Now.ToString("yyyyMMdd")

        ' Although key_next_no is 5, the number restarts at 001 while no registration row uses
        ' today's prefix. Asking again therefore repeats 001.
        Assert.Equal(sPrefix & "001", clsConn.sGetPrimaryKey("reg_id"))
        Assert.Equal(sPrefix & "001", clsConn.sGetPrimaryKey("reg_id"))
        ' Once a row holds the 001 key, the next key moves on to 002.
        Assert.True(clsConn.bExNonQuery("INSERT INTO registration (reg_id) VALUES ('" & sPrefix & "001')", False))
        Assert.Equal(sPrefix & "002", clsConn.sGetPrimaryKey("reg_id"))
        ' A key name with no key_setting row gives an empty string.
        Assert.Equal("", clsConn.sGetPrimaryKey("no_such_key"))
    End Sub

    <Fact>
    Public Sub Type2FallsBackToMySQL()
        ' A Config with Type 2 is rewritten to Type 1, and statements still run against MySQL.
        TestConfig.Write("2")
        Dim clsConn As New clsDB()
        Assert.Equal("1", sSetting("Type"))

        Assert.True(clsConn.bExNonQuery("DELETE FROM key_setting WHERE key_name = 't2_a'", False))
        Assert.True(clsConn.bExNonQuery("INSERT INTO key_setting (key_name) VALUES ('t2_a')", False))
        Assert.Equal("1", sValue("SELECT COUNT(*) AS v FROM key_setting WHERE key_name = 't2_a'"))
    End Sub

    <Fact>
    Public Sub ConfigWithoutLocationShowsTheBoxInItsLanguage()
        ' With Location missing, construction shows one box, captioned in the Config language en.
        TestConfig.Write("1", "", "en")
        Assert.Equal({"Error"}, arrBoxCaptions(Function() New clsDB()))
    End Sub

    <Fact>
    Public Sub ConfigWithoutTypeOrLanguageGetsDefaults()
        ' An empty Type and Language are written back as 0 and tc. Construction then shows two
        ' boxes with the tc caption.
        TestConfig.Write("", "7", "")
        Assert.Equal({"錯誤", "錯誤"}, arrBoxCaptions(Function() New clsDB()))
        Assert.Equal("0", sSetting("Type"))
        Assert.Equal("tc", sSetting("Language"))
    End Sub

    <Fact>
    Public Sub BadQueryShowsTheBoxAndIsLogged()
        Dim clsConn As clsDB = clsConnect()
        ' The path is relative to the current directory, as errLog's Log/error.log is. Deleting
        ' the file first means its content comes only from this test.
        Dim sLogFile As String = IO.Path.GetFullPath("Log/error.log")
        If IO.File.Exists(sLogFile) Then IO.File.Delete(sLogFile)

        ' A failing query in sExReader returns an empty string and logs the error.
        Assert.Equal("", clsConn.sExReader("SELECT nothing FROM no_such_view", "nothing"))
        ' A failing query passed to the constructor shows an Error box.
        Assert.Equal({"Error"}, arrBoxCaptions(Function() New clsDB("SELECT * FROM no_such_query")))

        ' Each logged entry carries its statement after "SQL: ", so both failures appear in the
        ' file.
        Dim sEntry As String = IO.File.ReadAllText(sLogFile)
        Assert.Contains("SQL: SELECT nothing FROM no_such_view", sEntry)
        Assert.Contains("SQL: SELECT * FROM no_such_query", sEntry)
    End Sub

    <Fact>
    Public Sub WrongPassOrBadInputDecryptsToNothing()
        Dim clsConn As clsDB = clsConnect()
        ' A wrong pass and input that is not base64 both decrypt to an empty string.
        Assert.Equal("", clsConn.AES_Decrypt(clsConn.AES_Encrypt("secret", "right"), "wrong"))
        Assert.Equal("", clsConn.AES_Decrypt("not base64!", "right"))
    End Sub

End Class
