Imports DLL_Connection
Imports Xunit

'the log rows that bExNonQuery writes into the twin tables of tcma_log
Public Class AuditLogTests

    ''' <summary>
    ''' This suffix is added after a table's own column list to build its tcma_log twin. The leading
    ''' comma and the closing parenthesis let it follow the base columns directly.
    ''' </summary>
    Private Const sLogCols As String = ", location_id VARCHAR(20), log_sql_action VARCHAR(10), log_sql TEXT, log_dt DATETIME)"
    ''' <summary>
    ''' The closing parenthesis is left off so the twin definition can add update_by and update_dt
    ''' before the log columns.
    ''' </summary>
    Private Const sPatientCols As String = "(pat_id VARCHAR(20), pat_name_tc BLOB, pat_name_sc BLOB, pat_name_en BLOB, pat_sex VARCHAR(1), pat_hkid BLOB, " &
        "pat_tel_1 VARCHAR(20), pat_tel_2 VARCHAR(20), payGrp_id VARCHAR(20), pat_dob DATE, pat_addr VARCHAR(100), pat_referal VARCHAR(100), " &
        "pat_remark VARCHAR(200), pat_referal_other VARCHAR(100), pat_status VARCHAR(10)"

    <Fact>
    Public Sub InsertTakesLocationUnlessBypassed()
        ' Both tables are emptied, so the only tcma_log.herb row is the one this insert writes.
        Dim clsConn As clsDB = clsConnect("CREATE TABLE IF NOT EXISTS herb (herb_id VARCHAR(20), herb_name VARCHAR(50))",
                                          "CREATE TABLE IF NOT EXISTS tcma_log.herb (herb_id VARCHAR(20), herb_name VARCHAR(50)" & sLogCols,
                                          "DELETE FROM herb", "DELETE FROM tcma_log.herb")

        Assert.True(clsConn.bExNonQuery("INSERT INTO herb (herb_id, herb_name) VALUES ('H1', 'Ginseng')"))
        ' CONCAT_WS skips NULL arguments. Expecting exactly two parts therefore means location_id
        ' stays NULL in the herb log row, while key_setting log rows receive the Config Location
        ' 7.
        Assert.Equal("Ginseng|INSERT", sValue("SELECT CONCAT_WS('|', herb_name, log_sql_action, location_id) AS v FROM tcma_log.herb WHERE herb_id = 'H1'"))
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteAreCompletedFromTheOriginalRow()
        Dim clsConn As clsDB = clsConnect("DELETE FROM key_setting WHERE key_name = 'tu_a'",
                                          "DELETE FROM tcma_log.key_setting WHERE key_name = 'tu_a'",
                                          "INSERT INTO key_setting (key_name, key_header, key_dt_format, key_next_no, key_zero) VALUES ('tu_a', 'U', 'yyyy', 10, 3)")

        ' The row starts as key_next_no 10, and the update adds 5.
        Assert.True(clsConn.bExNonQuery("UPDATE key_setting SET key_next_no = key_next_no + 5 WHERE key_name = 'tu_a'"))
        Assert.Equal("15", sValue("SELECT key_next_no AS v FROM key_setting WHERE key_name = 'tu_a'"))
        ' The UPDATE log row takes header U, format yyyy and zero 3 from the stored row. It
        ' records key_next_no as 5 rather than 10 or 15, with location 7.
        Assert.Equal("U|yyyy|5|3|7", sValue("SELECT CONCAT_WS('|', key_header, key_dt_format, key_next_no, key_zero, location_id) AS v FROM tcma_log.key_setting WHERE key_name = 'tu_a' AND log_sql_action = 'UPDATE'"))

        Assert.True(clsConn.bExNonQuery("DELETE FROM key_setting WHERE key_name = 'tu_a'"))
        Assert.Equal("0", sValue("SELECT COUNT(*) AS v FROM key_setting WHERE key_name = 'tu_a'"))
        ' The DELETE log row copies the row as it stood just before deletion, so it carries the
        ' updated 15.
        Assert.Equal("U|yyyy|15|3|7", sValue("SELECT CONCAT_WS('|', key_header, key_dt_format, key_next_no, key_zero, location_id) AS v FROM tcma_log.key_setting WHERE key_name = 'tu_a' AND log_sql_action = 'DELETE'"))
    End Sub

    <Fact>
    Public Sub PatientDeleteRecordsTheMergeNote()
        ' Setup creates the patient table and its twin, which also has update_by and update_dt. It
        ' seeds TP1 with a name encrypted by MySQL AES_ENCRYPT.
        Dim clsConn As clsDB = clsConnect("CREATE TABLE IF NOT EXISTS patient " & sPatientCols & ")",
                                          "CREATE TABLE IF NOT EXISTS tcma_log.patient " & sPatientCols & ", update_by VARCHAR(20), update_dt DATETIME" & sLogCols,
                                          "DELETE FROM patient", "DELETE FROM tcma_log.patient",
                                          "INSERT INTO patient (pat_id, pat_name_en, pat_sex) VALUES ('TP1', AES_ENCRYPT('Chan', 'tcma'), 'M')")

        ' With logging on, the third argument TP2 is the record this patient was merged into.
        Assert.True(clsConn.bExNonQuery("DELETE FROM patient WHERE pat_id = 'TP1'", True, "TP2"))

        ' The note goes into pat_remark. The encrypted name decrypts to Chan, so the log row keeps
        ' the stored bytes as they were.
        Assert.Equal("Has been merged with patient record TP2|Chan|M", sValue("SELECT CONCAT_WS('|', pat_remark, CONVERT(AES_DECRYPT(pat_name_en, 'tcma'), CHAR), pat_sex) AS v FROM tcma_log.patient WHERE pat_id = 'TP1' AND log_sql_action = 'DELETE'"))

        'a remark already there stays after the note
        Assert.True(clsConn.bExNonQuery("INSERT INTO patient (pat_id, pat_referal, pat_remark) VALUES ('TP3', 'Friend', 'Allergic')", False))
        ' TP3 was inserted with logging off, so this DELETE writes its only log row.
        Assert.True(clsConn.bExNonQuery("DELETE FROM patient WHERE pat_id = 'TP3'", True, "TP2"))
        ' The note comes first, then a comma and space, then the remark that was already there.
        Assert.Equal("Has been merged with patient record TP2, Allergic", sValue("SELECT pat_remark AS v FROM tcma_log.patient WHERE pat_id = 'TP3'"))
    End Sub

    <Fact>
    Public Sub NoLogRowWithoutLogOrTwin()
        Dim clsConn As clsDB = clsConnect("DELETE FROM key_setting WHERE key_name = 'tn_a'",
                                          "DELETE FROM tcma_log.key_setting WHERE key_name = 'tn_a'",
                                          "CREATE TABLE IF NOT EXISTS no_twin (id INT)", "DELETE FROM no_twin")

        ' Passing False turns logging off. The row is stored, but no twin row is written.
        Assert.True(clsConn.bExNonQuery("INSERT INTO key_setting (key_name) VALUES ('tn_a')", False))
        Assert.Equal("1", sValue("SELECT COUNT(*) AS v FROM key_setting WHERE key_name = 'tn_a'"))
        Assert.Equal("0", sValue("SELECT COUNT(*) AS v FROM tcma_log.key_setting WHERE key_name = 'tn_a'"))

        ' The flag starts as True, so the False assertion proves the call ran and returned False.
        Dim bResult As Boolean = True
        ' no_twin has no tcma_log twin. With logging on, the call fails and the insert is not
        ' kept. Any message box it shows is closed by arrBoxCaptions so the test does not block.
        arrBoxCaptions(Sub() bResult = clsConn.bExNonQuery("INSERT INTO no_twin (id) VALUES (1)"))
        Assert.False(bResult)
        Assert.Equal("0", sValue("SELECT COUNT(*) AS v FROM no_twin"))
    End Sub

End Class
