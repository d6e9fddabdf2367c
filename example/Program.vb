Imports DLL_Connection

'the part of a calling program: connect, keep a key row, take keys, list them, encrypt
Module Program

    ''' <summary>
    ''' The key_setting row is written only when bHasPrimaryKey finds no row named example_id, so
    ''' running again does not add a duplicate. The row sets header EX, an empty date format, a next
    ''' number of 1 and a width of 5.
    ''' </summary>
    Sub Main()
        Dim clsConn As New clsDB()

        If Not clsConn.bHasPrimaryKey("key_setting", "key_name", "example_id") Then
            clsConn.bExNonQuery("INSERT INTO key_setting (key_name, key_header, key_dt_format, key_next_no, key_zero) VALUES ('example_id', 'EX', '', 1, 5)")
        End If

        ' Going by HandOutPrimaryKeys, each call returns the current number and then advances it.
        ' On a freshly inserted row these two lines print EX00001 and then EX00002.
        Console.WriteLine("key: " & clsConn.sGetPrimaryKey("example_id"))
        Console.WriteLine("key: " & clsConn.sGetPrimaryKey("example_id"))

        ' When the constructor is given SQL, it runs that SQL at once, and DataTable holds the
        ' result.
        Dim clsList As New clsDB("SELECT key_name, key_header, key_dt_format, key_next_no, key_zero FROM key_setting")
        For Each dr As DataRow In clsList.DataTable.Rows
            Console.WriteLine("key_setting: " & String.Join(", ", dr.ItemArray))
        Next

        ' The same pass must be given to AES_Decrypt to get the text back.
        Dim sEncrypted As String = clsConn.AES_Encrypt("example text", "example pass")
        Console.WriteLine("encrypted: " & sEncrypted)
        Console.WriteLine("decrypted: " & clsConn.AES_Decrypt(sEncrypted, "example pass"))
    End Sub

End Module
