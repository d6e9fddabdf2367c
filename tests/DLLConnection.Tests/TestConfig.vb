Imports DLL_Connection

'writes the Config that clsDB reads beside its DLL
Public Module TestConfig

    Public ReadOnly sConfigPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(clsDB).Assembly.Location), "Config")

    Public Sub Write(ByVal psType As String, ByVal psLocation As String, ByVal psLanguage As String)
        Dim ds As New DataSet("NewDataSet")
        Dim dt As DataTable = ds.Tables.Add("setting")
        dt.Columns.Add("name")
        dt.Columns.Add("value")
        If psType <> "" Then dt.Rows.Add("Type", psType)
        If psLocation <> "" Then dt.Rows.Add("Location", psLocation)
        If psLanguage <> "" Then dt.Rows.Add("Language", psLanguage)
        dt.Rows.Add("Source", "127.0.0.1")
        dt.Rows.Add("Port", "3307")
        ds.WriteXml(sConfigPath)
    End Sub

End Module
