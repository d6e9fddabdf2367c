Imports DLL_Connection

'writes the Config that clsDB reads beside its DLL, runs the tests' own SQL and closes message boxes
Public Module TestConfig

    ''' <summary>
    ''' The Config file sits in the directory of the clsDB assembly.
    ''' </summary>
    Public ReadOnly sConfigPath As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(clsDB).Assembly.Location), "Config")

    ''' <summary>
    ''' The defaults give a Type 1 Config that connects to port 3307 at Location 7 in en. An empty
    ''' argument leaves that row out, which lets tests act out a missing setting.
    ''' </summary>
    Public Sub Write(Optional ByVal psType As String = "1", Optional ByVal psLocation As String = "7", Optional ByVal psLanguage As String = "en", Optional ByVal psPort As String = "3307")
        ' The Config is an XML DataSet with a setting table holding name and value columns.
        ' sSetting reads it back in the same shape.
        Dim ds As New DataSet("NewDataSet")
        Dim dt As DataTable = ds.Tables.Add("setting")
        dt.Columns.Add("name")
        dt.Columns.Add("value")
        If psType <> "" Then dt.Rows.Add("Type", psType)
        If psLocation <> "" Then dt.Rows.Add("Location", psLocation)
        If psLanguage <> "" Then dt.Rows.Add("Language", psLanguage)
        ' Source is always 127.0.0.1. Only Port can point somewhere with no server.
        dt.Rows.Add("Source", "127.0.0.1")
        dt.Rows.Add("Port", psPort)
        ds.WriteXml(sConfigPath)
    End Sub

    Public Function sSetting(ByVal psName As String) As String
        Dim ds As New DataSet
        ' The file is read fresh on each call, so it sees values clsDB wrote back, such as Type 2
        ' becoming 1.
        ds.ReadXml(sConfigPath)
        Dim dr() As DataRow = ds.Tables("setting").Select("name = '" & psName & "'")
        ' A name with no row gives Nothing.
        Return If(dr.Length = 0, Nothing, dr(0)("value").ToString)
    End Function

    'a Type 1 Config and a connected clsDB; each statement runs without a log row
    Public Function clsConnect(ParamArray arrSQL() As String) As clsDB
        ' Write is called with its defaults, which overwrites whatever Config an earlier test left
        ' behind.
        Write()
        Dim clsConn As New clsDB()
        For Each sSQL As String In arrSQL
            ' Setup runs without log rows. A failing statement throws, so a broken setup fails the
            ' test before any assertion.
            If Not clsConn.bExNonQuery(sSQL, False) Then Throw New Exception("setup failed: " & sSQL)
        Next
        Return clsConn
    End Function

    Public Function sValue(ByVal psSQL As String) As String
        ' A new clsDB is built from the current Config for each call. The query must name its
        ' column v.
        Return New clsDB().sExReader(psSQL, "v")
    End Function

    'runs pAction and closes every message box it shows; gives their captions
    Public Function arrBoxCaptions(ByVal pAction As Action) As List(Of String)
        Dim arrCaption As New List(Of String)
        ' Each tick captures and closes whatever forms are open, every 300 ms.
        Using tmrClose As New Windows.Forms.Timer With {.Interval = 300}
            AddHandler tmrClose.Tick, Sub()
                                          ' OpenForms is copied with ToList because closing a form
                                          ' changes the collection while it is being walked.
                                          For Each frm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                              arrCaption.Add(frm.Text)
                                              frm.Close()
                                          Next
                                      End Sub
            ' The timer starts before pAction because pAction blocks while a box is open.
            tmrClose.Start()
            pAction()
        End Using
        ' The list is empty when no form was open at any tick.
        Return arrCaption
    End Function

End Module
