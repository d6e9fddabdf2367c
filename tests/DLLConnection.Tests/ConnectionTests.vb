Imports DLL_Connection
Imports Xunit

Public Class ConnectionTests

    <Fact>
    Public Sub QueryReturnsInsertedRows()
        TestConfig.Write("1", "7", "en")
        Dim clsSetup As New clsDB()
        Assert.True(clsSetup.bExNonQuery("DELETE FROM key_setting WHERE key_name LIKE 'tq_%'", False))
        Assert.True(clsSetup.bExNonQuery("INSERT INTO key_setting (key_name, key_header, key_zero) VALUES ('tq_a', 'A', 3), ('tq_b', 'B', 4)", False))

        Dim clsQuery As New clsDB("SELECT key_name, key_header FROM key_setting WHERE key_name LIKE 'tq_%' ORDER BY key_name")

        Assert.Equal(2, clsQuery.DataTable.Rows.Count)
        Assert.Equal("tq_a", clsQuery.DataTable.Rows(0)("key_name"))
        Assert.Equal("B", clsQuery.DataTable.Rows(1)("key_header"))
    End Sub

End Class
