Public Class clsErrorLog

    'append the error to Log/error.log, beside Log/sql.log of clsDB.LOG_SQL
    Public Sub errLog(ByVal pEx As Exception, ByVal psSQL As String)
        Try
            Dim sEntry As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & pEx.Message & Environment.NewLine & pEx.StackTrace & Environment.NewLine
            If psSQL <> "" Then
                sEntry &= "SQL: " & psSQL & Environment.NewLine
            End If

            IO.Directory.CreateDirectory("Log")
            IO.File.AppendAllText("Log/error.log", sEntry & Environment.NewLine)
        Catch ex As Exception
            'the caller is already handling an error: never throw from here
        End Try
    End Sub

End Class
