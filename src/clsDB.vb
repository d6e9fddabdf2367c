Imports System.Data.Odbc
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Wraps one ODBC connection whose driver and target come from an XML config file. It fills a
''' DataSet for SELECT statements and runs other statements either alone or inside a shared
''' transaction. It hands out numbered keys from key_setting. On MySQL it also parses each write
''' statement and inserts a matching row into a same-named table in the tcma_log database. Most
''' methods open conn on demand and close it when they finish, so it stays open across calls only
''' during a transaction or when setClsDB is told not to close it.
''' </summary>
Public Class clsDB

    'setting
    Private EL As New DLL_Error_Log.clsErrorLog
    ''' <summary>
    ''' Removing "Lib\" from the assembly path makes an assembly loaded from a Lib subfolder resolve
    ''' to its parent folder. For example, C:\App\Lib\x.dll becomes C:\App\x.dll, whose folder
    ''' C:\App is then used for the default source and for the Config file.
    ''' </summary>
    Dim sWorkingPath As String = Replace(Assembly.GetExecutingAssembly.Location, "Lib\", "")
    ''' <summary>
    ''' Default database source: a file named tcma beside the application. generateConnection
    ''' overwrites it with the Source setting, and ServerAddress returns whichever value is current.
    ''' </summary>
    Dim sSource As String = sWorkingPath.Substring(0, sWorkingPath.LastIndexOf(Path.DirectorySeparatorChar)) & "\" & "tcma"
    ''' <summary>
    ''' sUser and sPWD are filled by getDBPwd before any connection string is built, and every
    ''' MySQL, Access and log connection string reuses them.
    ''' </summary>
    Dim sUser As String = ""
    Dim sPWD As String = ""
    ''' <summary>
    ''' Main connection string. getDBPwd builds it first and generateConnection replaces it with the
    ''' one that passed its test. The LogConnStr setter can also overwrite it. connOpenNewConnection
    ''' uses it to open side connections that are separate from conn.
    ''' </summary>
    Dim sConnStr As String = ""
    ''' <summary>
    ''' "0" selects Access, "1" MySQL and "2" SQL Server with a MySQL fallback. It is compared both
    ''' as text and as a number, which works because VB converts "1" to 1 in numeric comparisons.
    ''' </summary>
    Dim sDBType As String = ""
    ''' <summary>
    ''' Location code read from the Location setting. sLogSQL and SetOther write it unquoted into
    ''' the location_id column of log rows.
    ''' </summary>
    Dim sLocationID As String = "" '2012-06-04
    ''' <summary>
    ''' Name of the main database. When the debug marker files exist, the constructors replace it
    ''' with the text of DEBUG_DB.txt.
    ''' </summary>
    Dim sTcmaDb As String = "tcma" '2012-09-07
    ''' <summary>
    ''' Staff value written as update_by in patient DELETE log rows. beginTransaction replaces it
    ''' only when given a non-empty value, so it keeps the last value passed until another one
    ''' arrives.
    ''' </summary>
    Dim sStaff As String = ""
    ''' <summary>
    ''' MySQL port, used unless the config file has a Port setting.
    ''' </summary>
    Dim sPort As String = "3306"
    ''' <summary>
    ''' Language code ("tc", "sc" or "en") that picks the text of error boxes and of patient merge
    ''' remarks. Any other value falls back to the "tc" texts.
    ''' </summary>
    Dim msLang As String = "tc" '2013-02-06

    '2013-03-06, CRF-0000426, Start
    Dim arrCurrentInfo As ArrayList = New ArrayList(System.Globalization.DateTimeFormatInfo.CurrentInfo.GetAllDateTimePatterns)
    ''' <summary>
    ''' Date patterns of the current and invariant cultures. SetOther tests pre-change values
    ''' against them to decide which values are dates. initKeyword removes every pattern containing
    ''' a dot from these live lists.
    ''' </summary>
    Dim arrInvariantInfo As ArrayList = New ArrayList(System.Globalization.DateTimeFormatInfo.InvariantInfo.GetAllDateTimePatterns)
    ''' <summary>
    ''' The clones give initKeyword a separate list to enumerate. Removing items from the very
    ''' ArrayList a For Each is walking would throw.
    ''' </summary>
    Dim clonearrCurrentInfo As ArrayList = CType(arrCurrentInfo.Clone, ArrayList)
    Dim clonearrInvariantInfo As ArrayList = CType(arrInvariantInfo.Clone, ArrayList)
    '2013-03-06, CRF-0000426, End

    Dim bPowerMode As Boolean = True
    ''' <summary>
    ''' Connector version as major.minor, set by getODBCVer. It is placed into every MySQL driver
    ''' name. For example, Version 5.3.4 becomes "5.3 Unicode" and the driver name becomes {MySQL
    ''' ODBC 5.3 Unicode Driver}; only 5.1 is used without the suffix.
    ''' </summary>
    Dim sODBCVer As String = ""

    'ExNonQuery - sqlLog
    Dim arrKeyWord As New ArrayList
    ''' <summary>
    ''' The log connection, command and transaction are shared by bBeginLogTransaction, bActionLog,
    ''' bCommitLogTransaction and bRollBackTransaction. A non-Nothing commandLog marks an open log
    ''' transaction.
    ''' </summary>
    Dim connLog As OdbcConnection                   'Odbc connection object
    Dim commandLog As OdbcCommand                   'Odbc Command object
    ''' <summary>
    ''' Connection on the main database. bSeperateSQL hands it to a fresh clsDB to read the rows a
    ''' statement is about to change, and NewLogConn rebuilds it for each parse.
    ''' </summary>
    Dim connLogSelect As OdbcConnection             'Odbc connection object - only for select query on log DB (AES-Encryption on non-local connection via ODBC - multi-threading problems 2012-04-02)
    Dim transactionLog As OdbcTransaction           'Odbc transaction object

    ''' <summary>
    ''' Pre-change row for the statement being logged. bSeperateSQL fills it, SetOther merges it
    ''' into the log values, and bActionLog resets it to an empty table afterwards so the next log
    ''' does not reuse a stale row.
    ''' </summary>
    Dim dtOriTbl As New DataTable

    'Merge total field
    Dim dtTempStkTake As DataTable
    ''' <summary>
    ''' Whole current_stock table, loaded on the first logged change to that table and reused for
    ''' the rest of this instance's life.
    ''' </summary>
    Dim dtTempHerb As DataTable

    '2012-09-19
    Public Function AES_Encrypt(ByVal input As String, ByVal pass As String) As String
        ' Encrypts text with a key built from the MD5 digest of pass. The result is returned as
        ' Base64. Any failure is logged and returns "", so callers cannot tell a failure from an
        ' empty result.
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim encrypted As String = ""
        Try
            ' A 32-byte buffer makes RijndaelManaged take a 256-bit key. The 16-byte digest is
            ' copied into it twice, at offset 0 and at offset 15.
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            ' ECB mode needs no IV, so the same input and pass always give the same output.
            ' AES_Decrypt relies on this by building the identical key and mode.
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim AESEncrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor
            ' The pass is hashed from its ASCII bytes, so non-ASCII characters become '?' before
            ' hashing. The input itself is encoded as UTF-8, because ASCIIEncoding.UTF8 is the
            ' shared Encoding.UTF8.
            Dim Buffer As Byte() = System.Text.ASCIIEncoding.UTF8.GetBytes(input)
            encrypted = System.Convert.ToBase64String(AESEncrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return encrypted
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function
    '2012-09-19
    Public Function AES_Decrypt(ByVal input As String, ByVal pass As String) As String
        ' Inverse of AES_Encrypt. It must derive the key in exactly the same way, or
        ' TransformFinalBlock will throw on the padding and the method returns "".
        Dim AES As New System.Security.Cryptography.RijndaelManaged
        Dim Hash_AES As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim decrypted As String = ""
        Try
            Dim hash(31) As Byte
            Dim temp As Byte() = Hash_AES.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(pass))
            Array.Copy(temp, 0, hash, 0, 16)
            Array.Copy(temp, 0, hash, 15, 16)
            AES.Key = hash
            AES.Mode = Security.Cryptography.CipherMode.ECB
            Dim AESDecrypter As System.Security.Cryptography.ICryptoTransform = AES.CreateDecryptor
            ' Invalid Base64 throws FormatException here, which is caught, logged and turned into
            ' "".
            Dim Buffer As Byte() = Convert.FromBase64String(input)
            decrypted = System.Text.ASCIIEncoding.UTF8.GetString(AESDecrypter.TransformFinalBlock(Buffer, 0, Buffer.Length))
            Return decrypted
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Before generateConnection runs, this is the default path beside the application. Afterwards
    ''' it is the Source value from the config file.
    ''' </summary>
    Public ReadOnly Property ServerAddress() As String
        Get
            Return sSource
        End Get
    End Property

    ''' <summary>
    ''' Reading returns the tcma_log connection string from sLogConnection. Assigning replaces
    ''' sConnStr, the main connection string used by connOpenNewConnection.
    ''' </summary>
    Public Property LogConnStr() As String
        Get
            Return sLogConnection()
        End Get
        Set(ByVal value As String)
            sConnStr = value
        End Set
    End Property

    'property
    Public Property ConnStr() As String
        Get
            Return sConnStr
        End Get
        Set(ByVal value As String)
            sConnStr = value
        End Set
    End Property

    Public Property Connection() As OdbcConnection
        Get
            Return conn
        End Get
        Set(ByVal value As OdbcConnection)
            conn = value
        End Set
    End Property

    Public Property DataView() As DataView
        Get
            Return dv
        End Get
        Set(ByVal value As DataView)
            dv = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first table of the DataSet filled by setClsDB, which is the same table the
    ''' DataView wraps. It throws if no query has been run yet.
    ''' </summary>
    Public Property DataTable() As DataTable
        Get
            Return ds.Tables(0)
        End Get
        Set(ByVal value As DataTable)
            dt = value
        End Set
    End Property

    Public Property DataAdapter() As OdbcDataAdapter
        Get
            Return da
        End Get
        Set(ByVal value As OdbcDataAdapter)
            da = value
        End Set
    End Property

    Public Property DataSet() As DataSet
        Get
            Return ds
        End Get
        Set(ByVal value As DataSet)
            ds = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the text of the adapter's select command. After setting it, updateDataSet
    ''' runs the new text on the same adapter and DataSet. It needs da from an earlier setClsDB.
    ''' </summary>
    Public Property SQL() As String
        Get
            Return da.SelectCommand.CommandText
        End Get
        Set(ByVal value As String)
            da.SelectCommand.CommandText = value
        End Set
    End Property

    'property
    Private conn As OdbcConnection
    Private da As OdbcDataAdapter
    Private ds As DataSet
    Private dt As DataTable
    Private dv As DataView
    ''' <summary>
    ''' gCommand being non-Nothing is the flag, checked by bExNonQuery, bCommitTransaction and
    ''' bRollBackTransaction, that a beginTransaction is in progress on conn.
    ''' </summary>
    Private gCommand As OdbcCommand         'for transaction
    Private gTransaction As OdbcTransaction 'for transaction

    ''' <summary>
    ''' Finds the installed MySQL connector version in the registry. It scans subkeys whose names
    ''' contain "MySQL Connector"; if several match, the last one enumerated wins. It returns False
    ''' when none is found or an error occurs.
    ''' </summary>
    Private Function getODBCVer() As Boolean
        Try
            ' A missing vendor key gives Nothing, so the loop is skipped, sODBCVer stays empty and
            ' the method returns False.
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\MySQL AB")

                If key IsNot Nothing Then
                    For Each sn As [String] In key.GetSubKeyNames()
                        If sn.Contains("MySQL Connector") Then
                            Using connKey As RegistryKey = key.OpenSubKey(sn)
                                ' Cuts Version at its last dot, so 5.1.13 becomes 5.1. A Version
                                ' with no dot makes Substring(0, -1) throw, which is caught and
                                ' returns False.
                                sODBCVer = connKey.GetValue("Version", "").ToString.Substring(0, connKey.GetValue("Version", "").ToString.LastIndexOf("."))
                                ' Only 5.1 keeps its plain number. Every other version gets "
                                ' Unicode" appended, matching the driver name used in connection
                                ' strings.
                                Select Case sODBCVer
                                    Case "5.1"
                                        sODBCVer = sODBCVer
                                    Case Else
                                        sODBCVer = sODBCVer + " Unicode"
                                End Select
                            End Using
                        End If
                    Next
                End If
            End Using

            ' An empty version means no connector was found. The constructors then throw.
            If sODBCVer.ToString.Trim = "" Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    '2012-06-07, for password
    Public Sub New()
        ' Both files are looked up relative to the current directory. The whole text of
        ' DEBUG_DB.txt, including any trailing line break, becomes the database name.
        If File.Exists("_DEBUG") AndAlso File.Exists("DEBUG_DB.txt") Then
            sTcmaDb = File.ReadAllText("DEBUG_DB.txt")
        End If

        '2012-09-07, get the DB info from connection file, assume the connection file always exist. otherwise, crash
        'get DB password
        getDBPwd()

        'get ODBC driver version
        If Not getODBCVer() Then
            ' getDBPwd has already run, but its connection string was built before sODBCVer was
            ' known. generateConnection rebuilds it after this check passes.
            Throw New Exception
        End If

        '2012-08-06
        AddHandler SystemEvents.PowerModeChanged, AddressOf PowerModeChanged

        ' A failed connection only shows a message. The object is still created, conn may be
        ' Nothing or untested, and later calls fail through their own error handling. The
        ' PowerModeChanged subscription added just before stays in place until Dispose removes it.
        If Not generateConnection() Then
            Select Case msLang '2013-02-06
                Case "tc"
                    MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
                Case "sc"
                    MsgBox("系统与资料库的连接发生错误，请再次尝试", MsgBoxStyle.Critical, "错误")
                Case "en"
                    MsgBox("Connection failed, please check your network connection", MsgBoxStyle.Critical, "Error")
                Case Else
                    MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
            End Select
        End If

    End Sub
    ''' <summary>
    ''' Flips bPowerMode on suspend and resume. The wait loops in openConnection, bTestConnection,
    ''' updateDataSet, bExNonQuery and sExReader poll it every five seconds and block until it is
    ''' True again.
    ''' </summary>
    Private Sub PowerModeChanged(ByVal Sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)

        ' Other modes, such as StatusChange, leave bPowerMode unchanged.
        If e.Mode = PowerModes.Suspend Then

            bPowerMode = False

            Console.WriteLine(Now.ToString("yyyy/MM/dd HH:mm:ss") & " Power Mode : Suspended")

        ElseIf e.Mode = PowerModes.Resume Then

            bPowerMode = True

            Console.WriteLine(Now.ToString("yyyy/MM/dd HH:mm:ss") & " Power Mode : Resume")

        End If

    End Sub

    'for encrypted string pass-in
    Public Sub New(ByVal SQL As String)
        If File.Exists("_DEBUG") AndAlso File.Exists("DEBUG_DB.txt") Then
            sTcmaDb = File.ReadAllText("DEBUG_DB.txt")
        End If

        '2012-09-07, get the DB info from connection file, assume the connection file always exist. otherwise, crash
        'get DB password
        getDBPwd()

        'get ODBC driver version
        If Not getODBCVer() Then
            Throw New Exception
        End If

        ' Unlike the parameterless constructor, this one does not subscribe to PowerModeChanged.
        ' For instances built this way bPowerMode stays True, so the wait loops never block.
        Try
            '2012-06-04
            If Not generateConnection() Then
                Select Case msLang '2013-02-06
                    Case "tc"
                        MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("系统与资料库的连接发生错误，请再次尝试", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Connection failed, please check your network connection", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
                End Select

                ' Leaves the instance without a DataSet, so the DataTable property throws if read.
                Exit Sub
            End If
            ' setClsDB shows its own message and returns False on failure instead of throwing, and
            ' its result is not checked here. It closes conn when it finishes.
            setClsDB(SQL, conn)

        Catch ex As Exception
            Select Case msLang '2013-02-06
                Case "tc"
                    MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
                Case "sc"
                    MsgBox("系统与资料库的连接发生错误，请再次尝试", MsgBoxStyle.Critical, "错误")
                Case "en"
                    MsgBox("Connection failed, please check your network connection", MsgBoxStyle.Critical, "Error")
                Case Else
                    MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
            End Select
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Unhooks the static SystemEvents handler, which otherwise keeps this instance reachable, then
    ''' closes conn. If conn is Nothing, Close throws, the catch logs it and Finalize is skipped.
    ''' </summary>
    Public Sub Dispose()
        Try
            RemoveHandler SystemEvents.PowerModeChanged, AddressOf PowerModeChanged
            conn.Close()
            Finalize()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens conn if it is closed and switches its current database. It leaves the connection open
    ''' on success. It returns False, without logging, when conn is Nothing, and closes conn on any
    ''' error.
    ''' </summary>
    Public Function setDBScheme(ByVal psSchemeName As String) As Boolean
        Try
            If conn IsNot Nothing Then
                If conn.State = ConnectionState.Closed Then
                    conn.Open()
                End If
                ' ChangeDatabase throws on an unknown name; the catch then logs, closes and
                ' returns False.
                conn.ChangeDatabase(psSchemeName)
                Return True
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            Return False
        End Try
    End Function

    '2011-11-07 function added
    '2012-06-04, readXML use Application Path instead of relative path
    '2012-12-05, consider merge race tcma database, remove testConnection
    '2012-12-19, load setting from user profile
    Private Function generateConnection() As Boolean
        ' This local DataSet shadows the ds field, so reading the config file leaves the query
        ' results of this instance untouched.
        Dim ds As New DataSet
        Dim dr() As DataRow = Nothing
        Dim dbTypeValue As String = ""
        Dim newDR As DataRow = Nothing


        ' A per-user file at Documents\.TCMA\Config takes priority. Otherwise the Config file
        ' beside the application is used, and any setting written back below goes to whichever
        ' file was read.
        Dim sAPPDATA As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\.TCMA\Config"
        Dim sWorkingPath As String = Replace(Assembly.GetExecutingAssembly.Location, "Lib\", "")
        Dim sAPPPATH As String = ""

        ' The config path is chosen by File.Exists on the per-user path. When it is missing, the
        ' application-folder path is used.
        If IO.File.Exists(sAPPDATA) Then
            sAPPPATH = sAPPDATA
        Else
            sAPPPATH = sWorkingPath.Substring(0, sWorkingPath.LastIndexOf(Path.DirectorySeparatorChar)) & "\Config"
        End If

        Try
            If File.Exists(sAPPPATH) Then
                ' The file must contain a table named setting with name and value columns. Each
                ' lookup below filters that table by name.
                ds.ReadXml(sAPPPATH)

                ' A file with no tables means no settings, so no connection is made.
                If ds.Tables.Count = 0 Then
                    Return False
                End If
            Else
                Return False
            End If

            ' If the file has tables but none named setting, this With target is Nothing. The
            ' first Select then throws and the catch returns False.
            With ds.Tables("setting")
                '1th Read Type
                dr = .Select("name = 'Type'")
                ' A missing Type defaults to "0" (Access) and is saved back, so the next start
                ' reads it from the file.
                If dr.Length = 0 Then
                    dbTypeValue = "0"


                    newDR = .NewRow
                    newDR("name") = "Type"
                    newDR("value") = dbTypeValue
                    .Rows.Add(newDR)

                    ' Rewrites the whole config file with the added row.
                    ds.WriteXml(sAPPPATH)
                Else
                    dbTypeValue = dr(0)("value").ToString.Trim
                End If
                sDBType = dbTypeValue

                '2013-02-06
                'read language
                dr = .Select("name = 'Language'")
                ' A missing Language is added as "tc" and saved. msLang keeps its default "tc".
                If dr.Length = 0 Then
                    newDR = .NewRow
                    newDR("name") = "Language"
                    newDR("value") = "tc"
                    .Rows.Add(newDR)

                    ds.WriteXml(sAPPPATH)
                Else
                    msLang = dr(0)("value").ToString
                End If

                '2012-06-04
                '2nd Read Location
                dr = .Select("name = 'Location'")

                ' Location and Source are required. Without them no connection string can be built
                ' and the method returns False.
                If dr.Length = 0 Then
                    Return False
                Else
                    sLocationID = dr(0)("value").ToString
                End If

                '3rd Read Computer IP
                dr = .Select("name = 'Source'")
                ' Source is the server name for MySQL and SQL Server, and the .mdb file path for
                ' Access.
                If dr.Length = 0 Then
                    Return False
                Else
                    sSource = dr(0)("value").ToString
                End If

                '4th Read Port Number
                dr = .Select("name = 'Port'")
                ' Port is optional. Without it, 3306 stays in effect.
                If dr.Length > 0 Then
                    sPort = dr(0)("value").ToString
                End If

                ''''''''''''''''''''''''''''''''Complusory arguments'''''''''''''''''''''''''''''''

                Select Case dbTypeValue
                    ' Any Type other than 0, 1 or 2 matches no case, so control leaves the Try
                    ' without a Return. The function then returns False after the Finally runs.
                    Case "0"
                        'Access
                        If sSource = "TCMA" Then
                            ' The literal Source value TCMA stands for a file named TCMA beside
                            ' the application. The full path is saved back, so later starts skip
                            ' this step.
                            sSource = sWorkingPath.Substring(0, sWorkingPath.LastIndexOf(Path.DirectorySeparatorChar)) & "\" & "TCMA"
                            dr = .Select("name = 'Source'")
                            dr(0)("value") = sSource
                            ds.WriteXml(sAPPPATH)
                        End If

                        '5th Check File Exist or not
                        If Not File.Exists(sSource) Then
                            ' This message is always in the tc language, whatever msLang holds.
                            MsgBox("無法與資料庫取得連繫, 請聯絡系統管理員", MsgBoxStyle.Critical, "錯誤")
                            Return False
                        End If

                        ' Access connection string for the .mdb file, using user Admin and the
                        ' password chosen by getDBPwd.
                        sConnStr = "Driver={Microsoft Access Driver (*.mdb)};dbq=" & sSource & ";Uid=Admin;Pwd=" & sPWD

                        conn = New OdbcConnection(sConnStr)

                        '6th TestConnection
                        If Not bTestConnection() Then
                            ' The throw goes to the catch, which logs and returns False. The
                            ' Finally below closes conn.
                            Throw New Exception
                        End If

                        ' Even on success the Finally closes conn. Every path leaves the
                        ' connection closed, and later calls open it on demand.
                        Return True

                    ' MySQL connection to sTcmaDb on sSource:sPort with UTF-8, using the driver
                    ' name built from sODBCVer.
                    Case "1"
                        '7th Create Connection Based on dbType
                        sConnStr = "Driver={MySQL ODBC " & sODBCVer & " Driver};Server=" & sSource & ";charset=UTF8;Database=" & sTcmaDb & ";User=" & sUser & ";Password=" & sPWD & ";Port=" & sPort & ";"
                        conn = New OdbcConnection(sConnStr)

                        '8th TestConnection
                        If Not bTestConnection() Then
                            Return False
                        End If
                        Return True

                    ' First tries the SQLEXPRESS instance on Source with Windows authentication.
                    ' If that test fails, it falls back to the MySQL settings.
                    Case "2"
                        'Start of 5th TestConnection
                        sConnStr = "Driver={SQL Server Native Client 10.0};Server=" & sSource & "\SQLEXPRESS; Database=" & sTcmaDb & ";Trusted_Connection=yes;"
                        conn = New OdbcConnection(sConnStr)

                        '6th TestConnection
                        If Not bTestConnection() Then
                            ' Fallback connection string, identical to the Type 1 case.
                            sConnStr = "Driver={MySQL ODBC " & sODBCVer & " Driver};Server=" & sSource & ";charset=UTF8;Database=" & sTcmaDb & ";User=" & sUser & ";Password=" & sPWD & ";Port=" & sPort & ";"
                            conn = New OdbcConnection(sConnStr)

                            If Not bTestConnection() Then
                                Throw New Exception
                            Else

                                '2012-06-18 - auto write mysql connection
                                dr = .Select("name = 'Type'")
                                ' After a successful MySQL fallback, Type becomes 1 and the file
                                ' is saved. The next start goes straight to MySQL, and sDBType
                                ' switches to MySQL logging behaviour now. When SQL Server
                                ' succeeds, sDBType stays "2".
                                dr(0)("value") = 1
                                sDBType = dr(0)("value").ToString
                                ds.WriteXml(sAPPPATH)

                            End If
                        End If


                        Return True

                End Select

                '''''''''''''''''''''''''''End of TestConnection''''''''''''''''''''''''''''

            End With

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False

        Finally
            ' Disposes only the local config DataSet. The conn built above survives for later use,
            ' closed.
            ds.Dispose()
            If conn IsNot Nothing Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same server, credentials and port as the main MySQL string, but fixed to the tcma_log
    ''' database.
    ''' </summary>
    Public Function sLogConnection() As String
        Try
            Return "Driver={MySQL ODBC " & sODBCVer & " Driver};Server=" & sSource & ";charset=UTF8;Database=tcma_log;User=" & sUser & ";Password=" & sPWD & ";Port=" & sPort & ";"
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function

    'method
    'setClsDB
    'With connection string pass-in
    'open the db, fill the data
    Public Function setClsDB(ByVal SQL As String, ByVal pConn As OdbcConnection, Optional ByVal bCloseConn As Boolean = True) As Boolean
        Try
            ' Opens the conn field, not pConn. The adapter below uses pConn, and when that is a
            ' different connection, such as connLogSelect, Fill opens and closes it itself.
            If Not openConnection() Then
                Throw New Exception
            End If

            '2013-08-01
            LOG_SQL(SQL)

            ' Each call replaces da, ds and dv, so results from an earlier query on this instance
            ' are dropped.
            da = New OdbcDataAdapter(SQL, pConn)
            ds = New DataSet

            Dim dtSt As DateTime = Now
            ' The table is named "ds". Both dv and the DataTable property, which takes Tables(0),
            ' point at it.
            da.Fill(ds, "ds")

            writeQueryTime(da.SelectCommand.CommandText, Now - dtSt)

            ' The view is unfiltered and unsorted over the new table.
            dv = New DataView(ds.Tables("ds"))

            Return True
        Catch ex As Exception
            Select Case msLang '2013-02-06
                Case "tc"
                    MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
                Case "sc"
                    MsgBox("系统与资料库的连接发生错误，请再次尝试", MsgBoxStyle.Critical, "错误")
                Case "en"
                    MsgBox("Connection failed, please check your network connection", MsgBoxStyle.Critical, "Error")
                Case Else
                    MsgBox("系統與資料庫的連接發生錯誤，請再次嘗試", MsgBoxStyle.Critical, "錯誤")
            End Select
            EL.errLog(ex, SQL)

            Return False
        Finally
            ' Closes the conn field only, and only when bCloseConn is True. Passing False keeps it
            ' open for follow-up calls that expect an open connection.
            If bCloseConn Then
                conn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Re-runs the current select command into the existing DataSet after clearing its rows. dv
    ''' stays bound to the same table and so shows the refreshed rows. It needs an earlier setClsDB,
    ''' blocks while the machine is suspended, and has no error handling, so exceptions reach the
    ''' caller.
    ''' </summary>
    Public Sub updateDataSet()
        While Not bPowerMode
            Threading.Thread.Sleep(5000)
        End While

        ' Clear removes rows but keeps the table and its columns, so Fill appends into the same
        ' "ds" table.
        ds.Clear()
        Dim dtSt As DateTime = Now
        da.Fill(ds, "ds")

        writeQueryTime(da.SelectCommand.CommandText, Now - dtSt)
    End Sub

    ''' <summary>
    ''' Appends one tab-separated timing line per query, but only while a marker file named TCMATEST
    ''' exists in the startup folder. Errors are shown in a message box and not rethrown, so a
    ''' timing failure never fails the query.
    ''' </summary>
    Private Sub writeQueryTime(ByVal SQL As String, ByVal time As TimeSpan)
        Try
            ' Without the marker file nothing is written, so normal runs pay only for one
            ' existence check.
            If Not IO.File.Exists(Application.StartupPath & "\TCMATEST") Then Return

            Dim sFile As String = Application.StartupPath & "\SQL_Time_Report.txt"
            ' On first use the file is created and given a header row, then the entry is appended.
            If Not IO.File.Exists(sFile) Then
                Dim fs As System.IO.FileStream = IO.File.Create(sFile)
                fs.Close()
                fs.Dispose()

                Using objWriter As New System.IO.StreamWriter(sFile, True)
                    objWriter.WriteLine("Date" & vbTab & "SQL Statement" & vbTab & "Query Time (Millisecond)")
                    objWriter.Close()
                End Using
            End If

            Using objWriter As New System.IO.StreamWriter(sFile, True)
                ' Duration is written in milliseconds, so a TimeSpan of 0.25 seconds is written as
                ' 250.
                objWriter.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & SQL & vbTab & time.TotalMilliseconds)
                objWriter.Close()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Sub

    'bTestConnect
    Public Function bTestConnection() As Boolean
        'change 2012-03-08 try-catch-finally
        Try
            ' Waits while the machine is suspended before trying the connection.
            While Not bPowerMode
                Threading.Thread.Sleep(5000)
            End While

            ' Uses a 5-second timeout just for the test; the Finally puts back 30. The caller gets
            ' True only when Open succeeded, and conn is closed again either way.
            conn.ConnectionTimeout = 5
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Closing here means a successful test still leaves conn closed. Callers reopen it
            ' through openConnection.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            conn.ConnectionTimeout = 30
        End Try
    End Function

    'open connection
    Private Function openConnection() As Boolean
        Try
            ' Blocks in five-second sleeps while suspended, so no command is sent during sleep.
            While Not bPowerMode
                Threading.Thread.Sleep(5000)
            End While

            ' Only a Closed connection is opened. An already open conn, as during a transaction,
            ' is reused as is.
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    'Transaction - begin
    'now the transaction system is desgined for local access
    Public Function beginTransaction(Optional ByVal pbLog As Boolean = True, Optional psStaff As String = "") As Boolean '2013-1112
        Try
            ' Opens conn and leaves it open. It stays open until bCommitTransaction or
            ' bRollBackTransaction closes it.
            If Not openConnection() Then
                Throw New Exception
            End If

            ' Setting gCommand switches bExNonQuery into transaction mode, where every statement
            ' shares this command and gTransaction.
            gCommand = New OdbcCommand
            gCommand.Connection = conn

            ' The transaction lives on the conn field. Any method that closes conn in between,
            ' such as sExReader or setClsDB, ends it.
            gTransaction = conn.BeginTransaction()
            gCommand.Transaction = gTransaction

            ' For MySQL with pbLog, a second transaction is opened on the log database. From then
            ' on, log rows written by bExNonQuery go into it, and bCommitTransaction commits it
            ' before the main one.
            If sDBType = 1 Then 'MySQL
                If pbLog = True Then
                    If Not bBeginLogTransaction() Then
                        Throw New Exception
                    End If
                End If
            End If

            '2013-1112
            If psStaff <> "" Then
                ' An empty psStaff keeps whatever value sStaff already held.
                sStaff = psStaff
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            gCommand = Nothing
            conn.Close()
            Return False
        End Try

    End Function

    'Transaction - commit
    Public Function bCommitTransaction(Optional ByVal pbLog As Boolean = True) As Boolean
        ' Commits the main transaction and, for MySQL with pbLog, the log transaction first. It
        ' returns False when no transaction is active. The Finally clears gCommand and closes conn
        ' on every path.
        Try
            ' Without beginTransaction, gCommand is Nothing and the method only returns False. The
            ' Finally still closes conn.
            If Not gCommand Is Nothing Then
                Select Case sDBType
                    Case 0
                        gTransaction.Commit()
                        Return True
                    ' Order matters: the log is committed first. If that fails, the main
                    ' transaction is rolled back, so data changes are not committed when their log
                    ' commit failed.
                    Case 1
                        If pbLog = True Then
                            If bCommitLogTransaction() Then
                                gTransaction.Commit()
                                Return True
                            Else
                                gTransaction.Rollback()
                                Return False
                            End If
                        Else
                            gTransaction.Commit()
                            Return True
                        End If
                    Case Else
                        gTransaction.Commit()
                        Return True
                End Select
            Else
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            gTransaction.Rollback()
            Return False
        Finally
            ' Clearing gCommand ends transaction mode. The next bExNonQuery runs as a standalone
            ' statement.
            gCommand = Nothing
            conn.Close()
        End Try
    End Function

    'Transaction - rollback
    Public Function bRollBackTransaction() As Boolean
        ' Rolls back the main transaction and, if a log transaction is open, that one too, closing
        ' its connection. It returns False when no transaction is active.
        Try
            If Not gCommand Is Nothing Then
                gTransaction.Rollback()
                ' commandLog is non-Nothing only while a log transaction begun by
                ' bBeginLogTransaction is still open.
                If Not commandLog Is Nothing Then
                    transactionLog.Rollback()
                    commandLog = Nothing
                    connLog.Close()
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            gTransaction.Rollback()
            Return False
        Finally
            gCommand = Nothing
            conn.Close()
        End Try
    End Function

    'exNonQuery
    '2012-07-20, a new parm pbLog is added for avoiding recursive call(if the bExNonQuery is for inserting log)
    Public Function bExNonQuery(ByVal SQL As String,
                                Optional ByVal pbLog As Boolean = True,
                                Optional ByVal psPatID As String = "",
                                Optional ByVal psScheme As String = "tcma") As Boolean

        ' Per-call transaction used only for MySQL with logging. It ties the statement and its log
        ' row together when no outer transaction exists.
        Dim muTrans As OdbcTransaction  'micro transaction
        Try


            LOG_SQL(SQL)

            ' Statements wait here while the machine is suspended.
            While Not bPowerMode
                Threading.Thread.Sleep(5000)
            End While

            ' Two modes. Without beginTransaction the statement runs on its own and conn is closed
            ' afterwards. Within a transaction it reuses gCommand and leaves conn open.
            If gCommand Is Nothing Then     'bExNonQuery is not a transaction query
                Using command As New OdbcCommand(SQL, conn)

                    If Not openConnection() Then
                        Throw New Exception
                    End If

                    ' Any schema other than tcma is selected on the open connection before the
                    ' statement runs.
                    If psScheme <> "tcma" Then
                        If conn IsNot Nothing Then
                            If conn.State = ConnectionState.Open Then
                                conn.ChangeDatabase(psScheme)
                            End If
                        End If
                    End If

                    '-----------Access, SQL Server system-----------
                    Select Case sDBType
                        ' Access and SQL Server statements run without a log row.
                        Case "0", "2"
                            command.ExecuteNonQuery()
                            conn.Close()
                            Return True
                        ' MySQL with logging. The statement runs inside muTrans, then a log
                        ' transaction is opened, the log row is written, and the log is committed
                        ' before muTrans. Any failed step rolls back muTrans, so the change is not
                        ' committed without its log row having been committed first.
                        Case "1"
                            '-----------MySQL-----------
                            If pbLog = True Then
                                ' A Type outside 0 to 2 matches no case in this Select, and the
                                ' function returns False.
                                muTrans = conn.BeginTransaction()

                                command.Transaction = muTrans
                                Dim dtSt As DateTime = Now
                                command.ExecuteNonQuery()

                                writeQueryTime(SQL, Now - dtSt)

                                ' bBeginLogTransaction closes its own connection on failure, so
                                ' only muTrans needs rolling back here.
                                If Not bBeginLogTransaction() Then
                                    muTrans.Rollback()
                                    conn.Close()
                                    Return False
                                End If
                                If Not bActionLog(SQL, psPatID) Then
                                    muTrans.Rollback()
                                    conn.Close()
                                    Return False
                                End If
                                ' If the log commit fails, the data change is rolled back as well.
                                If bCommitLogTransaction() Then
                                    muTrans.Commit()
                                    conn.Close()
                                    Return True
                                Else
                                    muTrans.Rollback()
                                    conn.Close()
                                    Return False
                                End If
                            Else

                                ' No log row is written in this branch. The statement commits on
                                ' its own.
                                Dim dtSt As DateTime = Now
                                command.ExecuteNonQuery()

                                writeQueryTime(SQL, Now - dtSt)

                                conn.Close()
                                Return True
                            End If
                    End Select
                End Using
            Else    'bExNonQuery is a transaction query
                ' The statement joins gTransaction. Nothing is committed or closed here; that
                ' waits for bCommitTransaction or bRollBackTransaction.
                gCommand.CommandText = SQL

                Dim dtSt As DateTime = Now
                gCommand.ExecuteNonQuery()

                writeQueryTime(SQL, Now - dtSt)

                Select Case sDBType
                    Case "0", "2"  'Access, SQL Server
                        Return True
                    Case "1"  'MySQL                           
                        ' The log row goes into the log transaction opened by beginTransaction. If
                        ' no log transaction was begun, bActionLog fails because commandLog is
                        ' Nothing.
                        If pbLog = True Then
                            '2009-04-06-17.13.36-------------------------------start
                            If Not bActionLog(SQL, psPatID) Then
                                ' After this rollback gCommand is Nothing. Later bExNonQuery calls
                                ' from the same caller run outside any transaction, and
                                ' bCommitTransaction returns False.
                                gTransaction.Rollback()
                                gCommand = Nothing
                                conn.Close()
                                Return False
                            Else
                                Return True
                            End If
                        Else
                            Return True
                        End If
                End Select
            End If
        Catch ex As Exception
            EL.errLog(ex, SQL)
            ' Outside a transaction only the connection is closed. Inside one, the whole
            ' transaction is rolled back and transaction mode ends.
            If gCommand Is Nothing Then
                conn.Close()
                Return False
            Else
                gTransaction.Rollback()
                gCommand = Nothing
                conn.Close()
                Return False
            End If
        End Try
    End Function

    'exReader
    'If bExNonQuery is a transaction, it should not be invoked
    Public Function sExReader(ByVal SQL As String, ByVal pCol As String) As String
        ' Returns the first row's value of column pCol as text. It returns "" when there are no
        ' rows, the value is NULL, the column does not exist or any error occurs.
        Dim TS As String = ""

        Dim dataReader As OdbcDataReader = Nothing

        LOG_SQL(SQL)

        Try
            While Not bPowerMode
                Threading.Thread.Sleep(5000)
            End While

            ' The command runs on conn, the same connection beginTransaction uses. Closing it in
            ' the Finally ends any open transaction, which is why this must not be called during
            ' one.
            Using command As New OdbcCommand(SQL, conn)

                If Not openConnection() Then
                    Throw New Exception
                End If

                dataReader = command.ExecuteReader()

                'read first record if it is matched
                If dataReader.HasRows Then
                    ' Only the first row is read. Any further rows are ignored.
                    dataReader.Read()       'do not determine the number of rows

                    ' GetOrdinal throws when pCol is not in the result; the catch then returns "".
                    If Not dataReader.IsDBNull(dataReader.GetOrdinal(pCol)) Then
                        ' The value is converted to String by VB's implicit conversion, so a
                        ' number 5 becomes "5".
                        TS = dataReader(pCol)
                        dataReader.Close()
                    Else
                        TS = ""
                    End If
                End If


                ' With no rows, TS keeps "".
                Return TS
            End Using
        Catch ex As Exception
            EL.errLog(ex, SQL)
            Return ""
        Finally
            ' Closing conn also ends the reader.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens a separate connection from sConnStr, independent of conn and of any transaction on it.
    ''' The caller must close and dispose it. It returns Nothing on failure after logging.
    ''' </summary>
    Private Function connOpenNewConnection() As OdbcConnection
        Dim ConnCreate As New OdbcConnection(sConnStr)
        Try
            If ConnCreate.State = ConnectionState.Closed Then
                ConnCreate.Open()
            End If
            Return ConnCreate
        Catch ex As Exception
            EL.errLog(ex, "")
            Return Nothing
        End Try
    End Function

    '2012-06-06
    '=================         GET PRIMARY KEY           ================
    Public Function sGetPrimaryKey(ByVal psKeyName As String, Optional ByVal psPatID As String = "") As String
        ' This local conn shadows the field. Key lookups and updates run on their own connection
        ' and commit immediately, outside any transaction on this instance.
        Dim conn As OdbcConnection = Nothing
        ' Each New clsDB runs the full constructor, including registry reads and a test
        ' connection. Both instances are disposed in the Finally.
        Dim clsKey As New clsDB
        Dim clsCheck As New clsDB

        Dim query As String = ""
        Dim keyValue As String = ""
        Dim keyTable As String = ""
        Dim srcKey As String = ""

        Try
            conn = connOpenNewConnection()
            If conn Is Nothing Then
                Return ""
            End If

            ' The key name is passed as a parameter, so quotes in it are not part of the SQL text.
            query = "SELECT * FROM key_setting WHERE key_name = ?"
            Dim dtKey As New DataTable
            Using command As New OdbcCommand(query, conn)
                command.Parameters.AddWithValue("key_name", psKeyName)
                Using adapter As New OdbcDataAdapter(command)
                    adapter.Fill(dtKey)
                End Using
            End Using
            clsKey.dv = New DataView(dtKey)

            ' An unknown key name returns "" before the counter update, so nothing in key_setting
            ' changes.
            If clsKey.dv.Count = 0 Then
                Return ""
            Else
                With clsKey.dv(0)
                    ' Without a date format the key is header plus next number, zero-padded to
                    ' key_zero digits. Header P, next number 42 and key_zero 6 give P000042. The
                    ' counter is then raised to 43.
                    If .Item("key_dt_format").ToString.Trim = "" Then
                        keyValue = keyValue.ToString & .Item("key_header").ToString.Trim
                        keyValue = keyValue.ToString & ""
                        ' PadLeft only pads and never cuts, so a number longer than key_zero keeps
                        ' all its digits.
                        keyValue = keyValue.ToString & .Item("key_next_no").ToString.Trim.PadLeft(CInt(.Item("key_zero")), "0")
                    Else
                        ' With a date format, the prefix is header plus the current time in that
                        ' format. Header R with format yyMM gives R followed by two digits of year
                        ' and two of month.
                        keyValue = keyValue.ToString & .Item("key_header").ToString.Trim
                        keyValue = keyValue.ToString & Now.ToString(.Item("key_dt_format").ToString.Trim)

                        ' Maps the key to the table holding existing keys. A name not listed
                        ' leaves keyTable empty; the query below then fails, is logged, and is
                        ' treated as no existing key.
                        Select Case psKeyName
                            Case "pat_id"
                                keyTable = "patient"
                            Case "reg_id"
                                keyTable = "registration"
                            Case "consult_id"
                                keyTable = "consultation"
                            Case "pay_id"
                                keyTable = "payment"
                            Case "po_id"
                                keyTable = "purchase_order"
                            Case "stkIn_id"
                                keyTable = "stock_in"
                            Case "stkTake_id"
                                keyTable = "stock_take"
                            Case "stkAdj_id"
                                keyTable = "stock_adjust"
                            Case "stkShift_id"
                                keyTable = "stock_shift"
                        End Select

                        ' Looks for any existing key starting with the current prefix. Finding
                        ' none means this is the first key of a new date period, so the counter
                        ' restarts.
                        query = "SELECT " & psKeyName & " AS key_col FROM " & keyTable & " WHERE " & psKeyName & " LIKE ?"
                        Try
                            Using command As New OdbcCommand(query, conn)
                                command.Parameters.AddWithValue("key_value", keyValue & "%")
                                Dim oKey As Object = command.ExecuteScalar()
                                ' ExecuteScalar gives Nothing when no row matches, and DBNull when
                                ' the matching value is NULL. Both count as no existing key.
                                If oKey Is Nothing OrElse IsDBNull(oKey) Then
                                    srcKey = ""
                                Else
                                    srcKey = oKey.ToString
                                End If
                            End Using
                        Catch exKey As Exception
                            EL.errLog(exKey, query)
                            srcKey = ""
                        End Try

                        ' The counter is reset to 1 and the key ends in 1 padded to key_zero
                        ' digits. With key_zero 4 that is 0001. The increment below then makes the
                        ' stored next number 2.
                        If srcKey = "" Then
                            'if no primary key
                            query = "UPDATE key_setting SET key_next_no = 1 WHERE key_name = ?"

                            Using command As New OdbcCommand(query, conn)
                                command.Parameters.AddWithValue("key_name", psKeyName)
                                command.ExecuteNonQuery()
                            End Using

                            ' Uses the literal 1, not the stored number, since the row was just
                            ' reset.
                            keyValue = keyValue.ToString & "1".PadLeft(CInt(.Item("key_zero")), "0")
                        Else
                            'else if key existed

                            keyValue = keyValue.ToString & .Item("key_next_no").ToString.Trim.PadLeft(CInt(.Item("key_zero")), "0")
                        End If
                    End If
                End With

            End If

            'increment primary key value
            query = "UPDATE key_setting SET key_next_no = key_next_no + 1 WHERE key_name = ?"
            ' Runs after both branches, so the stored next number always ends up one past the
            ' number used in keyValue.
            Using command As New OdbcCommand(query, conn)
                command.Parameters.AddWithValue("key_name", psKeyName)
                command.ExecuteNonQuery()
            End Using

            ' The counter update has already been committed on the private connection. A caller
            ' that rolls back its own transaction does not undo it.
            Return keyValue
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        Finally
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
            End If
            clsKey.Dispose()
            clsCheck.Dispose()
        End Try
    End Function

    '=================         Only if the primary key is generated by PHP       ================
    Public Function bIncreasePrimaryKey(ByVal psKeyName As String, Optional ByVal psPatID As String = "") As Boolean
        Dim query As String = ""

        Try
            ' Quotes are doubled for every database. MySQL also treats backslash as an escape in
            ' string literals, so it is doubled too: a\b'c becomes a\\b''c.
            Dim sKeyName As String = psKeyName.Replace("'", "''")
            If sDBType = "1" Then
                sKeyName = psKeyName.Replace("\", "\\").Replace("'", "''")
            End If

            query = "UPDATE key_setting SET key_next_no = key_next_no + 1 WHERE key_name = '" & sKeyName & "'"

            ' Goes through bExNonQuery, so inside a transaction the increment joins gTransaction,
            ' and on MySQL it is written to the log.
            Return bExNonQuery(query, True, psPatID)
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    '=================         Check the primary key existance       ================
    Public Function bHasPrimaryKey(ByVal psTable As String,
                                   ByVal psKeyName As String,
                                   ByVal psPK As String) As Boolean

        Dim conn As OdbcConnection = Nothing
        Dim rstCount As String = ""
        Dim dataReader As OdbcDataReader = Nothing
        Dim query As String = ""

        Try
            ' Uses its own connection, so the check sees only committed data and does not touch
            ' conn.
            conn = connOpenNewConnection()
            If conn Is Nothing Then
                Return False
            End If

            ' Access has IIF instead of IF. The choice depends on whether the connection string
            ' contains the word Access. The table and column names are placed in the text; only
            ' the key value is a parameter.
            query = "SELECT " & IIf(conn.ConnectionString.LastIndexOf("Access") > -1, "IIF", "IF") &
                    "(COUNT(*) IS NULL,0,COUNT(*)) AS COUNTPK FROM " & psTable &
                    " WHERE " & psKeyName & " = ?"

            Using command As New OdbcCommand(query, conn)
                command.Parameters.AddWithValue("pk", psPK)
                dataReader = command.ExecuteReader()

                'read first record if it is matched
                If dataReader.HasRows Then
                    dataReader.Read()       'do not determine the number of rows

                    If Not dataReader.IsDBNull(0) Then
                        rstCount = dataReader("COUNTPK")
                        dataReader.Close()
                    Else
                        rstCount = ""
                    End If
                End If

                ' Only an exact "0" returns False. Any other count, or an empty result, returns
                ' True. Errors return False.
                If rstCount = "0" Then
                    Return False
                Else
                    Return True
                End If
            End Using
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            If conn IsNot Nothing Then
                conn.Close()
                conn.Dispose()
            End If
        End Try
    End Function

    'sqlLog
    '2012-05-23 - integrate exNonQuery - sqlLog - start
    '2012-05-25, constructor added
    Private Sub NewLogConn()
        ' Despite the log name, this connects to the main database sTcmaDb with the MySQL driver.
        ' It is used only to read pre-change rows.
        connLogSelect = New OdbcConnection("Driver={MySQL ODBC " & sODBCVer & " Driver};Server=" & sSource & ";charset=UTF8;Database=" & sTcmaDb & ";User=" & sUser & ";Password=" & sPWD & ";Port=" & sPort & ";")
    End Sub

    ''' <summary>
    ''' Order sets the positions used by bSeperateSQL: 0 INSERT INTO, 1 VALUES, 2 UPDATE, 3 SET, 4
    ''' WHERE, 5 DELETE FROM, 6 AND, 7 OR, 8 "(", 11 ",", 14 "=", 15 "&lt;", 16 "&gt;", 17 LIKE. The
    ''' others are listed but have no case.
    ''' </summary>
    Private Sub initKeyword()
        Dim sKeyWord As String
        'Init keywork for ArrayList
        arrKeyWord.Add("INSERT INTO")
        arrKeyWord.Add("VALUES")
        arrKeyWord.Add("UPDATE")
        arrKeyWord.Add("SET")
        arrKeyWord.Add("WHERE")
        arrKeyWord.Add("DELETE FROM")
        arrKeyWord.Add("AND")
        arrKeyWord.Add("OR")
        arrKeyWord.Add("(")
        arrKeyWord.Add(")")
        arrKeyWord.Add("'")
        arrKeyWord.Add(",")
        arrKeyWord.Add("-")
        arrKeyWord.Add("+")
        arrKeyWord.Add("=")
        arrKeyWord.Add("<")
        arrKeyWord.Add(">")
        arrKeyWord.Add("LIKE")

        '2013-03-06, CRF-0000426, Start
        'Delete format on Current and Invariant DateTime info

        For Each sKeyWord In clonearrCurrentInfo
            ' Dotted patterns are removed from the lists SetOther uses to spot dates. On later
            ' calls Remove finds nothing more to remove and does nothing.
            If InStr(sKeyWord.ToString, ".") Then
                arrCurrentInfo.Remove(sKeyWord)
            End If
        Next

        For Each sKeyWord In clonearrInvariantInfo
            If InStr(sKeyWord.ToString, ".") Then
                arrInvariantInfo.Remove(sKeyWord)
            End If
        Next
        '2013-03-06, CRF-0000426, End
    End Sub

    ''' <summary>
    ''' Opens a new connection to tcma_log and starts a transaction on it. It binds commandLog to
    ''' that transaction so bActionLog can write into it. On failure it shows and logs the error,
    ''' closes the connection and returns False.
    ''' </summary>
    Private Function bBeginLogTransaction() As Boolean
        'Open a new Connection on logDB, begin log transaction
        Try
            ' Built directly rather than through sLogConnection, but it produces the same string.
            connLog = New OdbcConnection("Driver={MySQL ODBC " & sODBCVer & " Driver};Server=" & sSource & ";charset=UTF8;Database=tcma_log;User=" & sUser & ";Password=" & sPWD & ";Port=" & sPort & ";")
            If connLog.State = ConnectionState.Closed Then
                connLog.Open()
            End If
            commandLog = New OdbcCommand
            commandLog.Connection = connLog

            ' The log transaction is separate from gTransaction and muTrans. The two are committed
            ' in sequence, not atomically.
            transactionLog = connLog.BeginTransaction()
            commandLog.Transaction = transactionLog
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            connLog.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Commits the log transaction and closes its connection. Clearing commandLog tells
    ''' bRollBackTransaction that no log transaction is open.
    ''' </summary>
    Private Function bCommitLogTransaction() As Boolean
        Try
            ' Throws if no log transaction was begun, for example when transactionLog is Nothing.
            ' The catch then closes connLog and returns False.
            transactionLog.Commit()
            commandLog = Nothing
            connLog.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            connLog.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a write statement into an INSERT on the same-named log table and runs it in the open
    ''' log transaction. It parses the statement with bSeperateSQL and builds the INSERT with
    ''' sLogSQL. On any failure it rolls back the log transaction itself and returns False.
    ''' </summary>
    Private Function bActionLog(ByVal pSQL As String, Optional ByVal psPatID As String = "") As Boolean '2013-01-02
        Dim sTableName As String = ""
        Dim iSQLAction As Integer = -1      '0: insert, 1: update, 2: delete
        Dim arrCol As New ArrayList
        Dim arrContent As New ArrayList
        Dim arrCondition As New ArrayList
        Dim logSQL As String = ""

        Try
            ' Must run before parsing, because bSeperateSQL looks keywords up by position in
            ' arrKeyWord.
            initKeyword()

            ' Parsing fills the table name, the action (0 insert, 1 update, 2 delete), the column
            ' list and the values. For updates and deletes it also loads the pre-change row into
            ' dtOriTbl.
            If bSeperateSQL(pSQL, sTableName, iSQLAction, arrCol, arrContent, arrCondition) Then
                'Here we get the table we need 
                '(arrCol, arrContent for insert/ update; arrCol, arrCondition for delete)

                logSQL = sLogSQL(pSQL, iSQLAction, sTableName, arrCol, arrContent, arrCondition, psPatID)
                ' sLogSQL returns "" when the column and value counts do not line up or a delta
                ' cannot be parsed. That is treated as a failure.
                If logSQL = "" Then
                    Throw New Exception
                Else
                    commandLog.CommandText = logSQL
                    Dim dtSt As DateTime = Now
                    commandLog.ExecuteNonQuery()

                    writeQueryTime(logSQL, Now - dtSt)

                    Return True
                End If
            Else
                ' On a parse failure the log transaction is rolled back here. The caller then
                ' rolls back its data change.
                transactionLog.Rollback()
                commandLog = Nothing
                connLog.Close()
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, logSQL)
            transactionLog.Rollback()
            commandLog = Nothing
            connLog.Close()
            Return False
        Finally
            ' Runs on every path, so a pre-change row never carries over to the next statement.
            dtOriTbl = New DataTable()
        End Try
    End Function

    ''' <summary>
    ''' Completes the log columns from the pre-change row. Columns already named by the statement
    ''' are dropped from that row, every remaining column is appended with its quoted value, and any
    ''' location_id entry is finally set to the chosen location. parrCol and parrCondition stay
    ''' parallel throughout.
    ''' </summary>
    Private Sub SetOther(ByVal pdtOriTbl As DataTable, ByRef parrCol As ArrayList, ByRef parrCondition As ArrayList)
        Dim i As Integer
        Dim sLocation As String = sLocationID
        '2013-0101
        '2013-01-02 add exception: update system date
        Dim arrCurrent() As String
        Dim arrInvariant() As String
        Dim dtTryParse As DateTime

        ' Location comes from the pre-change row when it has a non-empty location_id.
        ' patient_package rows always use this instance's location instead.
        If pdtOriTbl.Columns.Contains("location_id") Then
            ' Both paths of this branch assign sLocationID, so for patient_package the row's value
            ' is never used.
            If pdtOriTbl.TableName = "patient_package" Then
                If pdtOriTbl.Rows.Count > 0 AndAlso pdtOriTbl.Rows(0).Item("location_id").ToString.Trim.Length <> 0 Then
                    sLocation = sLocationID
                End If
            Else
                If pdtOriTbl.Rows.Count > 0 AndAlso pdtOriTbl.Rows(0).Item("location_id").ToString.Trim.Length <> 0 Then
                    sLocation = pdtOriTbl.Rows(0).Item("location_id").ToString
                End If
            End If

        End If

        ' Removes the statement's own columns, with backticks stripped, from the pre-change table.
        ' Their values come from the statement, not the old row.
        For i = 0 To parrCol.Count - 1
            Try
                ' Columns that the pre-change table does not have make Remove throw. That is
                ' ignored, so a statement may name columns the select left out.
                pdtOriTbl.Columns.Remove(parrCol(i).ToString.Replace("`", ""))
            Catch ex As Exception

            End Try

        Next

        'Reset col arrayList
        For i = 0 To pdtOriTbl.Columns.Count - 1
            ' parrCol grows by every column left in the pre-change table, in table order. Later
            ' positions therefore depend on that select's column order.
            parrCol.Add(pdtOriTbl.Columns(i).ColumnName)

            ' With no pre-change row, every appended column gets NULL.
            If pdtOriTbl.Rows.Count > 0 Then
                'for get system date format
                arrCurrent = CType(arrCurrentInfo.ToArray(GetType(System.String)), String())
                arrInvariant = CType(arrInvariantInfo.ToArray(GetType(System.String)), String())

                ' Or, not OrElse, runs both parses. A value counts as a date if it matches any
                ' invariant or current-culture pattern without a dot.
                If DateTime.TryParseExact(pdtOriTbl.Rows(0).Item(i).ToString, arrInvariant, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtTryParse) _
                Or DateTime.TryParseExact(pdtOriTbl.Rows(0).Item(i).ToString, arrCurrent, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, dtTryParse) Then
                    ' Dates are rewritten as quoted yyyy/MM/dd HH:mm:ss, whatever their stored
                    ' format.
                    parrCondition.Add("'" & Format(CDate(pdtOriTbl.Rows(0).Item(i)), "yyyy/MM/dd HH:mm:ss") & "'")
                Else
                    ' Empty values become NULL. Others are quoted with inner quotes doubled, so
                    ' O'Neil becomes 'O''Neil'. IIf evaluates both branches before choosing.
                    parrCondition.Add(IIf(pdtOriTbl.Rows(0).Item(i).ToString = "", "NULL", "'" & pdtOriTbl.Rows(0).Item(i).ToString.Replace("'", "''") & "'"))
                End If
            Else
                'key is not found in this table
                parrCondition.Add("NULL")
            End If
        Next

        ' Only an exact location_id entry is replaced, and with the raw location value, unquoted,
        ' matching how sLogSQL appends it. A backticked `location_id` is left as is.
        For i = 0 To parrCol.Count - 1
            If parrCol(i) = "location_id" Then
                parrCondition(i) = sLocation
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits a write statement into table, action, columns and values by scanning character by
    ''' character. Text builds up in TS until its trimmed, upper-cased form equals a keyword. A
    ''' helper then reads what follows and moves i forward through its ByRef position, and the scan
    ''' resumes after it. It returns False when any helper fails or an exception occurs.
    ''' </summary>
    Private Function bSeperateSQL(ByVal pSQL As String,
                                  ByRef psTableName As String,
                                  ByRef piSQLAction As Integer,
                                  ByRef parrCol As ArrayList,
                                  ByRef parrContent As ArrayList,
                                  ByRef parrCondition As ArrayList) As Boolean

        ' connLogSelect is rebuilt for each parse, before any pre-change select runs.
        NewLogConn()

        Dim TS As String = ""
        Dim i As Integer
        Try
            ' A trailing semicolon is removed so it does not end up in the last value.
            pSQL = System.Text.RegularExpressions.Regex.Replace(pSQL.Trim, ";$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Tabs and line breaks are deleted, not replaced by spaces. Words separated only by a
            ' line break are joined, so such statements parse differently.
            pSQL = System.Text.RegularExpressions.Regex.Replace(pSQL.Trim, "\t|\r|\n", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' The helpers receive this array and index into it by the shared position i.
            Dim cSQL() As Char = pSQL.ToCharArray
            For i = 0 To cSQL.Length - 1
                TS = TS.ToString() & cSQL(i).ToString()
                ' Matching uses the whole buffer since the last reset. UPDATE is recognised only
                ' once TS holds exactly UPDATE, ignoring surrounding spaces.
                Select Case arrKeyWord.IndexOf(TS.Trim.ToUpper)
                    ' For INSERT INTO herb (a,b) VALUES ('x',1): the table becomes herb, "("
                    ' collects a and b, VALUES reads 'x', and "," reads 1 up to the closing
                    ' parenthesis at the end.
                    Case 0, 18  '"INSERT INTO"
                        piSQLAction = 0
                        If Not bGetTableName(cSQL, piSQLAction, i, psTableName) Then
                            Return False
                        End If

                        TS = ""
                    Case 1  '"VALUES" 
                        If Not bGetContent(cSQL, piSQLAction, i, parrContent, parrCondition) Then
                            Return False
                        End If

                        TS = ""
                    Case 2  '"UPDATE" 
                        piSQLAction = 1
                        If Not bGetTableName(cSQL, piSQLAction, i, psTableName) Then
                            Return False
                        End If

                        TS = ""
                    Case 5  '"DELETE FROM"
                        piSQLAction = 2
                        If Not bGetTableName(cSQL, piSQLAction, i, psTableName) Then
                            Return False
                        End If

                        TS = ""
                    ' An opening parenthesis starts the INSERT column list. bGetColumn reads names
                    ' up to ")".
                    Case 8  '"("
                        If Not bGetColumn(cSQL, piSQLAction, i, parrCol) Then
                            Return False
                        End If

                        TS = ""
                    Case 3, 4, _
                        6, 7 '"SET", "WHERE", "AND", "OR"
                        ' At WHERE, the rows the statement targets are read before the change. The
                        ' log row can then carry the old values of columns the statement does not
                        ' mention.
                        If arrKeyWord.IndexOf(TS.Trim.ToUpper) = 4 Then         'capture deleted row
                            ' condExp is the raw text after WHERE and is reused as the WHERE
                            ' clause of the pre-change select.
                            Dim condExp As String = pSQL.Substring(i + 1)
                            ' This helper instance runs the full constructor, then fills its
                            ' DataSet through connLogSelect.
                            Dim clsSelect As New clsDB
                            Select Case psTableName
                                Case "patient"
                                    ' Encrypted patient columns are decrypted in the select, so
                                    ' the log sees readable values. sLogSQL later re-encrypts some
                                    ' of them by position, so the column order here matters.
                                    clsSelect.setClsDB("SELECT pat_id, convert(AES_DECRYPT(pat_name_tc, 'tcma'), char) as pat_name_tc, convert(AES_DECRYPT(pat_name_sc, 'tcma'), char) as pat_name_sc, " _
                                                 & " convert(AES_DECRYPT(pat_name_en, 'tcma'), char) as pat_name_en, pat_sex, convert(AES_DECRYPT(pat_hkid, 'tcma'), char) as pat_hkid, pat_tel_1, pat_tel_2, payGrp_id, pat_dob, pat_addr, pat_referal, pat_remark, pat_referal_other, pat_status" _
                                                 & " FROM " & psTableName & " WHERE " & condExp, connLogSelect)
                                    dtOriTbl = clsSelect.DataTable

                                Case "consultation"
                                    clsSelect.setClsDB("SELECT consult_id, " & _
                                    " consult_dispense_staff, " & _
                                    " convert(AES_DECRYPT(consult_diagnosis,'tcma'),char) AS consult_diagnosis," & _
                                    "consult_diagnosis_state," & _
                                    "convert(AES_DECRYPT(consult_pulse,'tcma'),char) AS consult_pulse, " & _
                                    " convert(AES_DECRYPT(consult_tongue,'tcma'),char) AS consult_tongue, " & _
                                    " convert(AES_DECRYPT(consult_ill_name,'tcma'),char) AS consult_ill_name, " & _
                                    " convert(AES_DECRYPT(consult_ill_type,'tcma'),char) AS consult_ill_type, " & _
                                    " convert(AES_DECRYPT(consult_treatment,'tcma'),char) AS consult_treatment, " & _
                                    " convert(AES_DECRYPT(consult_remark,'tcma'),char) AS consult_remark, " & _
                                    "consult_app_reg_id, consult_app_start_time, " & _
                                    " consult_sick_leave_start, " & _
                                    " consult_sick_leave_end, " & _
                                    " consult_sick_leave_days, " & _
                                    " create_by, " & _
                                    " create_dt, " & _
                                    " update_by, " & _
                                    " update_dt " & _
                                    " FROM " & psTableName & " WHERE " & condExp, connLogSelect)
                                    dtOriTbl = clsSelect.DataTable

                                Case "stock_take_detail" 'Merge total field
                                    clsSelect.setClsDB("SELECT * FROM " & psTableName & " WHERE " & condExp, connLogSelect)
                                    ' Loads every matching row, then picks the first row matching
                                    ' condExp through DataTable.Select. That needs the WHERE text
                                    ' to also be a valid DataColumn expression; no match throws
                                    ' and parsing returns False.
                                    dtTempStkTake = clsSelect.DataTable.Copy
                                    dtOriTbl = New DataTable()
                                    dtOriTbl = dtTempStkTake.Clone
                                    ' ImportRow copies the row with its values into the empty
                                    ' clone, so dtOriTbl holds exactly one row.
                                    dtOriTbl.ImportRow(dtTempStkTake.Select(condExp)(0))
                                Case "current_stock"
                                    ' The whole table is loaded once per instance. Later changes
                                    ' are matched against that first snapshot, so rows changed
                                    ' after it was taken are logged with their snapshot values.
                                    If dtTempHerb Is Nothing Then
                                        clsSelect.setClsDB("SELECT * FROM " & psTableName, connLogSelect)
                                        dtTempHerb = clsSelect.DataTable.Copy
                                    End If
                                    dtOriTbl = New DataTable()
                                    dtOriTbl = dtTempHerb.Clone
                                    dtOriTbl.ImportRow(dtTempHerb.Select(condExp)(0))
                                    Console.WriteLine(condExp)
                                Case "staff"
                                    ' Only statements starting with exactly this text, with this
                                    ' casing, get the password column decrypted. Other staff
                                    ' statements use SELECT *.
                                    If pSQL.StartsWith("Update staff SET staff_login_pw =") Then
                                        clsSelect.setClsDB("SELECT staffGrp_id, staff_id, convert(AES_DECRYPT(staff_login_pw,'tcma'),char) AS staff_login_pw, location_id, create_by, " & _
                                                       " create_dt, " & _
                                                       " update_by, " & _
                                                       " update_dt FROM " & psTableName & " WHERE " & condExp, connLogSelect)
                                        dtOriTbl = clsSelect.DataTable

                                    Else
                                        dtOriTbl = New DataTable()
                                        clsSelect.setClsDB("SELECT * FROM " & psTableName & " WHERE " & condExp, connLogSelect)
                                        dtOriTbl = clsSelect.DataTable
                                    End If

                                Case Else
                                    dtOriTbl = New DataTable()
                                    clsSelect.setClsDB("SELECT * FROM " & psTableName & " WHERE " & condExp, connLogSelect)
                                    dtOriTbl = clsSelect.DataTable
                            End Select
                            clsSelect.Dispose()

                        End If


                        ' After SET, WHERE, AND or OR, the next column name is read up to its
                        ' comparison operator.
                        If Not bGetColumn(cSQL, piSQLAction, i, parrCol) Then
                            Return False
                        End If

                        TS = ""
                    ' A comma means another value in an INSERT value list, or another column in an
                    ' UPDATE SET list or DELETE condition. Commas inside the INSERT column list
                    ' are used up by bGetColumn and never reach here.
                    Case 11  '","
                        Select Case piSQLAction
                            Case 0  '"INSERT INTO"
                                If Not bGetContent(cSQL, piSQLAction, i, parrContent, parrCondition) Then
                                    Return False
                                End If

                            Case 1  '"UPDATE"
                                If Not bGetColumn(cSQL, piSQLAction, i, parrCol) Then
                                    Return False
                                End If

                            Case 2  '"DELETE FROM"
                                If Not bGetColumn(cSQL, piSQLAction, i, parrCol) Then
                                    Return False
                                End If

                        End Select

                        TS = ""
                    ' After =, <, > or LIKE the value is read. bGetColumn leaves the position just
                    ' before the operator so this case is reached.
                    Case 14, 15, _
                         16, 17  '"=", "<", ">", "LIKE"
                        If Not bGetContent(cSQL, piSQLAction, i, parrContent, parrCondition) Then
                            Return False
                        End If

                        TS = ""
                End Select

            Next

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the word after the keyword until it is followed by whitespace, trims it and leaves the
    ''' position at that whitespace. It returns False when no whitespace follows before the end.
    ''' </summary>
    Private Function bGetTableName(ByVal pcSQL() As Char,
                                   ByVal piSQLAction As Integer,
                                   ByRef piChar As Integer,
                                   ByRef psTableName As String) As Boolean
        Dim TS As String = ""
        Dim i As Integer = 0
        Try
            ' The first character after the keyword is usually a space. A lone space cannot match
            ' the pattern, which needs at least two characters, so leading spaces are kept and
            ' trimmed.
            For i = piChar + 1 To pcSQL.Length - 1
                TS = TS.ToString & pcSQL(i)

                ' A name must be followed by whitespace. In INSERT INTO herb(a,b) the parenthesis
                ' and column list become part of the table name.
                If System.Text.RegularExpressions.Regex.IsMatch(TS, ".+\s$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    psTableName = TS.Trim

                    TS = ""
                    piChar = i
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads column names. For INSERT it collects comma-separated names until ")". For UPDATE and
    ''' DELETE it reads one name up to =, &lt;, &gt;, &lt;&gt;, &lt;=, &gt;= or LIKE. It then sets
    ''' the position so the operator is scanned again by bSeperateSQL.
    ''' </summary>
    Private Function bGetColumn(ByVal pcSQL() As Char,
                               ByVal piSQLAction As Integer,
                               ByRef piChar As Integer,
                               ByRef parrCol As ArrayList) As Boolean
        Dim TS As String = ""
        Dim sPreTS As String = ""
        Dim i As Integer

        Try
            For i = piChar + 1 To pcSQL.Length - 1
                TS = TS.ToString & pcSQL(i)
                Select Case piSQLAction
                    Case 0  'INSERT INTO
                        ' The position is set one past the closing parenthesis. The For loop then
                        ' steps over one more character, normally the space before VALUES.
                        If System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, ",", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            TS = System.Text.RegularExpressions.Regex.Replace(TS, ",$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                            parrCol.Add(TS.Trim)
                            TS = ""
                        ElseIf System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "\)", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            TS = System.Text.RegularExpressions.Regex.Replace(TS, "\)$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                            parrCol.Add(TS.Trim)
                            TS = ""
                            piChar = i + 1
                            Return True
                        End If
                    ' In WHERE id = 5, TS reaches " id =", the = is stripped to give id, and the
                    ' position is set before = so = is matched next.
                    Case 1, 2  'UPDATE, DELETE
                        If sPreTS <> "" Then
                            Select Case sPreTS

                                ' After "<", a following = or > makes a two-character operator,
                                ' which is stripped from the name. The position then points at
                                ' "<", so "<" is scanned again and its value is read.
                                Case "<"
                                    If System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "(\w|')", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                        TS = TS.Substring(0, TS.Length - 1)
                                        parrCol.Add(TS.Trim)
                                        TS = ""
                                        piChar = i - 1
                                        Return True
                                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "(>|=)", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                        TS = System.Text.RegularExpressions.Regex.Replace(TS, "(<>|<=)$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                        parrCol.Add(TS.Trim)
                                        TS = ""
                                        piChar = i - 1
                                        Return True
                                    End If
                                Case ">"
                                    If System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "(\w|')", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                        TS = TS.Substring(0, TS.Length - 1)
                                        parrCol.Add(TS.Trim)
                                        TS = ""
                                        piChar = i - 1
                                        Return True
                                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "=", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                        TS = System.Text.RegularExpressions.Regex.Replace(TS, ">=$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                        parrCol.Add(TS.Trim)
                                        TS = ""
                                        piChar = i - 1
                                        Return True
                                    End If
                                Case "LIKE"
                                    If System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "\s", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                        TS = System.Text.RegularExpressions.Regex.Replace(TS, "LIKE\s$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                        parrCol.Add(TS.Trim)
                                        TS = ""
                                        piChar = i - 5
                                        Return True
                                    End If
                            End Select
                        Else
                            ' Strips a leading parenthesis, so WHERE (a = 1) yields the column a.
                            If System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "^\(", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                TS = System.Text.RegularExpressions.Regex.Replace(TS, "^\(", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                            End If
                            ' Checked only on the current character, so a name is cut at the first
                            ' = even without surrounding spaces.
                            If System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "=", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                TS = System.Text.RegularExpressions.Regex.Replace(TS, "=$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                parrCol.Add(TS.Trim)
                                TS = ""
                                ' Backing up one leaves the = as the next character scanned, which
                                ' triggers the value read.
                                piChar = i - 1
                                Return True
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "(<|>)", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                sPreTS = pcSQL(i).ToString
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "LIKE$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                sPreTS = "LIKE"
                            End If

                        End If
                End Select
            Next

            Return False
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one value after an operator, comma or VALUES. Quoted strings end at a single quote
    ''' that has no quote beside it. Function calls end at ")". Other values end at a comma or
    ''' before OR, AND or WHERE. Values go to parrContent for INSERT and UPDATE and to parrCondition
    ''' for DELETE.
    ''' </summary>
    Private Function bGetContent(ByVal pcSQL() As Char,
                                ByVal piSQLAction As Integer,
                                ByRef piChar As Integer,
                                ByRef parrContent As ArrayList,
                                ByRef parrCondition As ArrayList) As Boolean
        Dim TS As String = ""
        Dim bQuote As Boolean = False
        Dim bFunction As Boolean = False
        Dim bFunQuote As Boolean = False
        Dim contentLen As Integer = 0
        Dim i As Integer = 0

        Try
            ' An UPDATE's WHERE values also go to parrContent, after the SET values, because the
            ' action is still 1.
            For i = piChar + 1 To pcSQL.Length - 1
                TS = TS.ToString & pcSQL(i)
                '2012-05-23-------------------
                If i = (pcSQL.Length - 1) Then
                    ' At the last character, the rest of the text, minus a trailing ")", becomes
                    ' the final value. For INSERT ... VALUES ('x',1) the last value is 1. This
                    ' check runs first, so pcSQL(i + 1) below never reads past the end.
                    TS = System.Text.RegularExpressions.Regex.Replace(TS.Trim, "\)$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                    Select Case piSQLAction
                        Case 0, 1
                            parrContent.Add(TS.Trim)
                        Case 2
                            parrCondition.Add(TS.Trim)
                    End Select
                    TS = ""
                    piChar = i + 1
                    Return True
                End If
                '-----------------------------------
                If piSQLAction = 0 AndAlso System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "^\(", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    ' In an INSERT value list the opening parenthesis after VALUES is dropped, so
                    ' the first value starts clean.
                    TS = ""
                Else
                    ' A leading quote starts a string value. Doubled quotes inside it do not end
                    ' it, so 'O''Neil' is read whole.
                    If Not bQuote AndAlso System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "^'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        bQuote = True
                    ElseIf Not bQuote Then
                        ' Text like AES_Encrypt( starts a function value. Commas and keywords
                        ' inside it do not end the value until its closing parenthesis.
                        If Not bFunction AndAlso Not bFunQuote AndAlso System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "^.+\($", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            bFunction = True
                        ElseIf bFunction AndAlso Not bFunQuote AndAlso System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            ' Inside a function a lone quote opens a string. While it is open, a
                            ' closing parenthesis or comma in the string does not end the
                            ' function.
                            If Not System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i - 1).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i + 1).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                bFunQuote = True
                            End If
                        ElseIf bFunction AndAlso Not bFunQuote AndAlso System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            bFunction = False
                        ElseIf bFunction Then
                            If bFunQuote AndAlso System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                If Not System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i - 1).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i + 1).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                    bFunQuote = False
                                End If
                            End If
                        End If

                        ' In qty + 1 WHERE, TS ends in whitespace plus WHERE. The value is qty +
                        ' 1, and the position moves back five so WHERE is matched next as a
                        ' keyword.
                        If Not bFunction AndAlso Not bFunQuote AndAlso System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, ".+(,|\s+OR|\s+AND|\s+WHERE)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            If System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, ",$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                ' The position stops before the comma, so bSeperateSQL sees the
                                ' comma next and reads the following item.
                                piChar = i - 1
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "OR$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                piChar = i - 2
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "AND$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                piChar = i - 3
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "WHERE$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                piChar = i - 5
                            End If

                            TS = System.Text.RegularExpressions.Regex.Replace(TS.Trim, "(,|OR|AND|WHERE)$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                            Select Case piSQLAction
                                Case 0, 1
                                    parrContent.Add(TS.Trim)
                                Case 2
                                    parrCondition.Add(TS.Trim)
                            End Select
                            TS = ""
                            Return True
                        End If
                    Else
                        ' Two quotes in a row are an empty string literal and end the value
                        ' immediately.
                        If System.Text.RegularExpressions.Regex.IsMatch(TS.Trim, "^''$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                            Select Case piSQLAction
                                Case 0, 1
                                    parrContent.Add(TS.Trim)
                                Case 2
                                    parrCondition.Add(TS.Trim)
                            End Select
                            TS = ""
                            piChar = i
                            Return True
                        Else
                            ' The closing quote is one with no quote on either side. The value
                            ' keeps its surrounding quotes.
                            If System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                If Not System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i - 1).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(pcSQL(i + 1).ToString, "'", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                    Select Case piSQLAction
                                        Case 0, 1
                                            parrContent.Add(TS.Trim)
                                        Case 2
                                            parrCondition.Add(TS.Trim)
                                    End Select
                                    TS = ""
                                    piChar = i
                                    Return True
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            Return False
        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the log INSERT for the same-named table in tcma_log. It uses the parsed columns and
    ''' values and adds log_sql_action, the original statement with quotes doubled, and NOW(). It
    ''' returns "" when counts do not line up or a delta is not numeric, which bActionLog treats as
    ''' failure.
    ''' </summary>
    Private Function sLogSQL(ByVal pSQL As String,
                             ByVal piSQLAction As Integer,
                             ByVal psTableName As String,
                             ByVal parrCol As ArrayList,
                             ByVal parrContent As ArrayList,
                             ByVal parrCondition As ArrayList,
            Optional ByVal psPatID As String = "") As String

        Dim logSQL As String = ""
        Dim sTS As String = ""
        Dim TS As String = ""
        Dim i As Integer = 0
        Dim bCheckIfContent As Boolean = False

        Dim arrContent As New ArrayList
        Try
            ' temp_status and herb rows are logged without an added location. Every other table
            ' gets location_id appended unless the statement already names it.
            Dim arrTableByPassLoc As New List(Of String)
            arrTableByPassLoc.Add("temp_status")
            arrTableByPassLoc.Add("herb")
            ' When the statement has no column list, no location column is named, but its value is
            ' still appended to the values below.
            If Not arrTableByPassLoc.Contains(psTableName) AndAlso _
               parrCol.IndexOf("location_id") = -1 And parrCol.IndexOf("`location_id`") = -1 Then
                If parrCol.Count > 0 Then parrCol.Add("location_id")

                If piSQLAction = 0 Or piSQLAction = 1 Then
                    parrContent.Add(sLocationID)

                ElseIf piSQLAction = 2 Then
                    parrCondition.Add(sLocationID)
                End If

            End If

            ' An insert logs the statement's own columns and values. INSERT INTO stock_in (a,b)
            ' VALUES ('x',1) logs (a,b,location_id, log_sql_action, log_sql, log_dt) with 'x',1,
            ' the location, 'INSERT', the statement and NOW().
            If piSQLAction = 0 Then
                logSQL = "INSERT INTO " & psTableName & " "
                ' Without a column list the log insert is positional. It starts with NULL, then
                ' the values, then the three log fields.
                logSQL += IIf(parrCol.Count = 0, "", "(" & Join(parrCol.ToArray, ",") & ", log_sql_action, log_sql, log_dt) ")
                logSQL += "VALUES ("
                logSQL += IIf(parrCol.Count = 0, "NULL,", "")
                logSQL += Join(parrContent.ToArray, ",") & ", "
                logSQL += "'INSERT', '" & Replace(pSQL, "'", "''") & "', NOW()"
                logSQL += ")"

                Return logSQL
            ElseIf piSQLAction = 1 Then
                ' Every column must have exactly one value. The SET and WHERE values are all in
                ' parrContent at this point, since bGetContent files UPDATE values there.
                If parrCol.Count = parrContent.Count + parrCondition.Count Then
                    'process content
                    Dim i1 As Integer
                    ' Columns are paired with values in order: first parrContent, then
                    ' parrCondition, whose index i restarts at 0.
                    For i1 = 0 To parrCol.Count - 1
                        If Not bCheckIfContent AndAlso i < parrContent.Count Then
                            ' A value equal to its own column name, as in SET a = a, is logged as
                            ' NULL.
                            If parrContent(i) = parrCol(i1) Then
                                arrContent.Add("NULL")
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(parrContent(i), "^" & parrCol(i1) & "\s*(\-|\+|\*|/)\s*(\-)?[0-9]+(\.[0-9]+)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                sTS = System.Text.RegularExpressions.Regex.Replace(parrContent(i), "^" & parrCol(i1) & "", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                sTS = System.Text.RegularExpressions.Regex.Replace(sTS, "\s", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                sTS = System.Text.RegularExpressions.Regex.Replace(sTS, "^\+", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                ' A delta that does not parse as a number makes the whole log
                                ' fail.
                                If Double.TryParse(sTS, 0) Then
                                    arrContent.Add(CDbl(sTS))
                                Else
                                    Return ""
                                End If

                            Else
                                arrContent.Add(parrContent(i))
                            End If
                            i += 1
                        Else
                            ' The content list is used up, so the condition list takes over from
                            ' its start.
                            If Not bCheckIfContent Then
                                bCheckIfContent = True
                                i = 0
                            End If
                            If parrCondition(i) = parrCol(i1) Then
                                arrContent.Add("NULL")
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(parrCondition(i), "^" & parrCol(i1) & "\s*(\-|\+|\*|/)\s*[0-9]+(\.[0-9]+)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                                sTS = System.Text.RegularExpressions.Regex.Replace(parrCondition(i), "^" & parrCol(i1) & "", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                sTS = System.Text.RegularExpressions.Regex.Replace(sTS, "\s", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Trim
                                If Double.TryParse(sTS, 0) Then
                                    arrContent.Add(CDbl(sTS))
                                Else
                                    Return ""
                                End If

                            Else
                                arrContent.Add(parrCondition(i))
                            End If
                            i += 1
                        End If

                    Next

                    'Merge total field
                    'Unify all $parrCol(n), $arrContent(n) once $parrCol(n)=location_id
                    Dim arrDupIndex As ArrayList
                    ' A column named twice, as in SET a = 1 WHERE a = 2, keeps only its first
                    ' position. The SET value wins, and later duplicates are removed from the
                    ' highest index down so lower indexes stay valid.
                    arrDupIndex = New ArrayList
                    For index1 = parrCol.Count - 1 To 0 Step -1
                        For index2 = index1 - 1 To 0 Step -1
                            If parrCol(index1) = parrCol(index2) Then
                                arrDupIndex.Add(index1)
                            End If
                        Next
                    Next
                    ' Removing from both lists at the same index keeps columns and values paired.
                    For Each index As Integer In arrDupIndex
                        parrCol.RemoveAt(index)
                        arrContent.RemoveAt(index)
                    Next
                    '========

                    dtOriTbl.TableName = psTableName
                    ' Fills in the old values of every column the statement did not mention, so
                    ' the log row shows the complete record.
                    SetOther(dtOriTbl, parrCol, arrContent)

                    logSQL = "INSERT INTO " & psTableName & " "
                    logSQL += "(" & Join(parrCol.ToArray, ",") & ", "
                    logSQL += "log_sql_action, log_sql, log_dt) "
                    logSQL += "VALUES ("
                    logSQL += Join(arrContent.ToArray, ",") & ", "
                    logSQL += "'UPDATE', '" & Replace(pSQL, "'", "''") & "', NOW()"
                    logSQL += ")"

                    Return logSQL
                Else
                    Return ""
                End If
            ElseIf piSQLAction = 2 Then
                ' For deletes, the columns and values come from the WHERE clause. SetOther then
                ' adds every other column from the pre-change row.
                If parrCol.Count = parrCondition.Count Then
                    ' dtOriTbl keeps whatever name the select gave it here. Only the UPDATE branch
                    ' renames it, so the patient_package rule in SetOther applies to updates only.
                    SetOther(dtOriTbl, parrCol, parrCondition)


                    ' For a delete whose WHERE names only pat_id, the list is pat_id, location_id,
                    ' then the patient select's columns without pat_id. Positions 2, 3, 4 and 6
                    ' are therefore the three name columns and pat_hkid, and 13 is pat_remark. The
                    ' four are wrapped in AES_Encrypt so the log stores them encrypted.
                    If psTableName = "patient" Then
                        parrCondition(2) = "AES_Encrypt(" & parrCondition(2).ToString.Trim & ", 'tcma')"
                        parrCondition(3) = "AES_Encrypt(" & parrCondition(3).ToString.Trim & ", 'tcma')"
                        parrCondition(4) = "AES_Encrypt(" & parrCondition(4).ToString.Trim & ", 'tcma')"
                        parrCondition(6) = "AES_Encrypt(" & parrCondition(6).ToString.Trim & ", 'tcma')"

                        'insert patient - merged here 2013/3/2
                        If parrCondition(13) = "NULL" Then
                            ' An empty remark becomes a note, in the current language, that the
                            ' record was merged with patient psPatID.
                            Select Case msLang '2013-02-06
                                Case "sc"
                                    parrCondition(13) = "'已跟病人编号 " & psPatID & " 之病人纪录进行合并' "
                                Case "en"
                                    parrCondition(13) = "'Has been merged with patient record " & psPatID & "'"
                                Case Else
                                    parrCondition(13) = "'已跟病人編號 " & psPatID & " 之病人紀錄進行合併' "
                            End Select
                        Else
                            ' Quotes are stripped from the existing remark before it is appended
                            ' to the merge note and requoted.
                            Dim sRemark As String = parrCondition(13).ToString.Replace("'", "")
                            parrCondition(13) = "'已跟病人編號 " & psPatID & " 之病人進行合併, " & sRemark & "'"

                            Select Case msLang '2013-02-06
                                Case "sc"
                                    parrCondition(13) = "'已跟病人编号 " & psPatID & " 之病人进行合并, " & sRemark & "'"
                                Case "en"
                                    parrCondition(13) = "'Has been merged with patient record " & psPatID & ", " & sRemark & "'"
                                Case Else
                                    parrCondition(13) = "'已跟病人編號 " & psPatID & " 之病人進行合併, " & sRemark & "'"
                            End Select
                        End If
                    End If

                    logSQL = "INSERT INTO " & psTableName & " "
                    logSQL += "(" & Join(parrCol.ToArray, ",") & ", "
                    ' Patient delete logs also record who made the change and when, using sStaff
                    ' from beginTransaction.
                    If psTableName = "patient" Then
                        logSQL += "update_by, update_dt, "
                    End If
                    logSQL += "log_sql_action, log_sql, log_dt) "
                    logSQL += "VALUES ("
                    logSQL += Join(parrCondition.ToArray, ",") & ", "

                    If psTableName = "patient" Then
                        logSQL += "'" & sStaff & "', NOW(), "
                    End If

                    ' The original statement is stored with its quotes doubled, so it fits inside
                    ' the quoted literal.
                    logSQL += "'DELETE', '" & Replace(pSQL, "'", "''") & "', NOW()"
                    logSQL += ")"

                    Return logSQL
                Else
                    Return ""
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function
    'End of pslog

    Public Sub LOG_SQL(ByVal SQL As String)
        ' Writes each statement with its call chain, but only while a file named _DEBUG exists in
        ' the current directory.
        If IO.File.Exists("_DEBUG") Then
            Dim ost As New StackTrace
            ' Skips this method's own frame and takes the next three callers, printed outermost
            ' first.
            Dim arrFrame = ost.GetFrames.Skip(1).Take(3).ToArray()
            Dim strOutput = ""

            For Each sf In arrFrame.Reverse()
                Dim sm As System.Reflection.MethodBase = sf.GetMethod
                Dim sModuleName As String = sm.Module.Name

                ' Only frames from modules whose names start with HM or TCMA are shown, as
                ' Type::Method()->, ahead of the SQL text.
                If sModuleName.StartsWith("HM") Or sModuleName.StartsWith("TCMA") Then
                    strOutput &= String.Format("{0}::{1}()->", sm.ReflectedType.Name, sm.Name)
                End If
            Next
            Try
                ' The path is relative to the current directory. If the Log folder is missing, the
                ' write fails and is ignored.
                IO.File.AppendAllText("Log/sql.log", strOutput & SQL & Environment.NewLine)
            Catch ex As Exception

            End Try
        End If
    End Sub
    '=================         GET DB PWD BASED ON CLIENT       ================
    Private Sub getDBPwd()

        ' Chooses the database user and password by an Owner value in the registry. An Owner that
        ' matches a known entry selects it. A missing key, empty Owner, unknown Owner or registry
        ' error leaves the General entry in use.
        Dim clientConfig As New Dictionary(Of String, String) From {
            {"General", "root"},
            {"CYSALIX", "root"}
        }

        Dim DBPassword As New Dictionary(Of String, String) From {
            {"General", "<DB_PASSWORD_GENERAL>"},
            {"CYSALIX", "<DB_PASSWORD_CLIENT>"}
        }

        Dim sDefaultClientConfig As String = "General"

        Try
            ' Opened read-only. A missing key gives Nothing and the defaults stay.
            Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\FendaNex Informatics Limited\TCMA")
            If regKey IsNot Nothing Then

                Dim sOwner As String = regKey.GetValue("Owner", "")
                If Not sOwner = "" Then
                    ' An Owner not in the password table is ignored rather than rejected, so the
                    ' defaults apply.
                    If DBPassword.ContainsKey(sOwner) Then
                        sDefaultClientConfig = sOwner
                    End If
                End If

                regKey.Close()
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try

        ' Both tables have the same entries, so the chosen name is found in each.
        sUser = clientConfig(sDefaultClientConfig)
        sPWD = DBPassword(sDefaultClientConfig)

        ' Built before getODBCVer and generateConnection run, so it still has an empty driver
        ' version and the default source. generateConnection replaces it.
        sConnStr = "Driver={MySQL ODBC " & sODBCVer & " Driver};Server=" & sSource & ";charset=UTF8;Database=" & sTcmaDb & ";User=" & sUser & ";Password=" & sPWD & ";Port=" & sPort & ";"
    End Sub

End Class
