Imports MySql.Data.MySqlClient

''' <summary>
''' One article row (Artikel, DB group MATERIAL), keyed by IdentNr.
''' </summary>
Public MustInherit Class Tab_Artikel_Base
    Public Property DBGrp As String = "MATERIAL"
    Public Property TableName As String = "Artikel"
    ''' <summary>
    ''' NoMatch is set True at the start of Read and cleared only after a row was loaded; Insert and
    ''' Update do not change it.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    Public Property IdentNr As String = ""
    Public Property ArtikelNr As String = ""
    Public Property LfKennz As String = ""
    Public Property Grp As String = ""
    Public Property Kurztext1 As String = ""
    Public Property Kurztext2 As String = ""
    Public Property Langtext As String = ""
    Public Property BruttoPreis As Double = 0
    Public Property NettoPreis As Double = 0
    Public Property Rabatt As Double = 0
    Public Property PE As Double = 0
    Public Property VPE As Double = 0
    Public Property EK As Double = 0
    Public Property Aufschlag As Double = 0
    Public Property VK2 As Double = 0
    Public Property VKInclMwSt As Double = 0
    Public Property KzKasse As Boolean = False
    ''' <summary>
    ''' Stand has no initialiser, so it holds the Date default until LoadRow or the caller sets it,
    ''' and that value is what Insert or Update then writes.
    ''' </summary>
    Public Property Stand As Date

    ' Columns after IdentNr, in the order of the parameters in AddParsMySQL / AddParsAccess.
    Private Shared ReadOnly Cols() As String = {"ArtikelNr", "LfKennz", "Grp", "Kurztext1", "Kurztext2", "Langtext", "BruttoPreis", "NettoPreis",
        "Rabatt", "PE", "VPE", "EK", "Aufschlag", "VK2", "VKInclMwSt", "KzKasse", "Stand"}

    Sub New()
        DB_Check_Init(DBGrp)
    End Sub

    ''' <summary>
    ''' IdentNr stays set when no row matches, so Insert writes the new row under it.
    ''' </summary>
    Sub New(ByVal _IdentNr As String)
        Try
            DB_Check_Init(DBGrp)
            IdentNr = _IdentNr
            ' The constructor reports the outcome only through NoMatch and ignores Read's return
            ' value.
            Read(IdentNr)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    Public Function Read(ByVal _IdentNr As String) As Boolean
        Try
            ' NoMatch and IdentNr are reset first, so a miss clears the previous result, but all
            ' other properties keep whatever values they held before.
            NoMatch = True
            IdentNr = _IdentNr
            Dim dt As New DataTable
            If dbMaterial.IsMySQL Then
                Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                    If Not IsNothing(conn) Then
                        ' The table name goes into the text, while the key is passed as a
                        ' parameter. The data adapter opens and closes the connection itself, so
                        ' no Open call is needed here.
                        Using cmd As New MySqlCommand("SELECT * FROM `" & TableName & "` WHERE `IdentNr` = @IdentNr", conn)
                            cmd.Parameters.AddWithValue("@IdentNr", IdentNr)
                            Using da As New MySqlDataAdapter(cmd)
                                da.Fill(dt)
                            End Using
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand("SELECT * FROM [" & TableName & "] WHERE [IdentNr] = ?", conn)
                            ' Access binds this single placeholder by position, so the parameter
                            ' name plays no part in matching.
                            cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = IdentNr
                            Using da As New OleDb.OleDbDataAdapter(cmd)
                                da.Fill(dt)
                            End Using
                        End Using
                    End If
                End Using
            End If
            ' Only the first row is used; further rows with the same IdentNr are ignored.
            If DT_HasRows(dt) Then
                LoadRow(dt.Rows(0))
                NoMatch = False
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

    Friend Sub LoadRow(dr As DataRow)
        ' IdentNr is also taken from the row, so the stored value of the key replaces the one
        ' passed to Read.
        IdentNr = Col_Str(dr, "IdentNr")
        ArtikelNr = Col_Str(dr, "ArtikelNr")
        LfKennz = Col_Str(dr, "LfKennz")
        Grp = Col_Str(dr, "Grp")
        Kurztext1 = Col_Str(dr, "Kurztext1")
        Kurztext2 = Col_Str(dr, "Kurztext2")
        Langtext = Col_Str(dr, "Langtext")
        BruttoPreis = Col_dbl(dr, "BruttoPreis")
        NettoPreis = Col_dbl(dr, "NettoPreis")
        Rabatt = Col_dbl(dr, "Rabatt")
        PE = Col_dbl(dr, "PE")
        VPE = Col_dbl(dr, "VPE")
        EK = Col_dbl(dr, "EK")
        Aufschlag = Col_dbl(dr, "Aufschlag")
        VK2 = Col_dbl(dr, "VK2")
        VKInclMwSt = Col_dbl(dr, "VKInclMwSt")
        ' Numeric columns pass through Col_dbl into Double and KzKasse through Col_bool, matching
        ' the Double and Boolean parameter types that Execute writes back.
        KzKasse = Col_bool(dr, "KzKasse")
        Stand = Col_date(dr, "Stand")
    End Sub

    Public Function Insert() As Boolean
        ' Both statements are built from Cols with IdentNr in front. With 17 names in Cols, the
        ' Access text gets 18 question marks, the first one for IdentNr, which is why Execute is
        ' called with bKeyFirst = True.
        Dim sqlMy As String = "INSERT INTO `" & TableName & "` (`IdentNr`, `" & String.Join("`, `", Cols) & "`) VALUES (@IdentNr, @" & String.Join(", @", Cols) & ")"
        Dim sqlAcc As String = "INSERT INTO [" & TableName & "] ([IdentNr], [" & String.Join("], [", Cols) & "]) VALUES (" & String.Join(", ", Enumerable.Repeat("?", Cols.Length + 1)) & ")"
        Return Execute(sqlMy, sqlAcc, True)
    End Function

    Public Function Update() As Boolean
        ' IdentNr is the WHERE key and is not in the SET list, so Update cannot change a row's
        ' key. In the Access text the 17 SET placeholders come before the WHERE placeholder, so
        ' Execute is called with bKeyFirst = False and adds IdentNr last.
        Dim sqlMy As String = "UPDATE `" & TableName & "` SET " & String.Join(", ", Cols.Select(Function(c) "`" & c & "`=@" & c)) & " WHERE `IdentNr` = @IdentNr"
        Dim sqlAcc As String = "UPDATE [" & TableName & "] SET " & String.Join(", ", Cols.Select(Function(c) "[" & c & "] = ?")) & " WHERE [IdentNr] = ?"
        Return Execute(sqlMy, sqlAcc, False)
    End Function

    ''' <summary>
    ''' Access binds by position: IdentNr comes first for Insert and last (the WHERE) for Update.
    ''' </summary>
    Private Function Execute(sqlMy As String, sqlAcc As String, bKeyFirst As Boolean) As Boolean
        ' ret is set True only after ExecuteNonQuery returned without an exception. The number of
        ' affected rows is not checked, so an Update whose IdentNr matches no row still returns
        ' True.
        Dim ret As Boolean = False
        Try
            If dbMaterial.IsMySQL Then
                Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                    If Not IsNothing(conn) Then
                        Using cmd As New MySqlCommand(sqlMy, conn)
                            ' MySQL binds by name, so these calls may stay in any order and the
                            ' same parameter set serves both Insert and Update; bKeyFirst is not
                            ' used on this branch. Text values pass through c_left with a length
                            ' per column, for example 20 for IdentNr and 50 for ArtikelNr.
                            cmd.Parameters.AddWithValue("@IdentNr", c_left(IdentNr, 20))
                            cmd.Parameters.AddWithValue("@ArtikelNr", c_left(ArtikelNr, 50))
                            cmd.Parameters.AddWithValue("@LfKennz", c_left(LfKennz, 10))
                            cmd.Parameters.AddWithValue("@Grp", c_left(Grp, 20))
                            cmd.Parameters.AddWithValue("@Kurztext1", c_left(Kurztext1, 40))
                            cmd.Parameters.AddWithValue("@Kurztext2", c_left(Kurztext2, 40))
                            ' Langtext is the only text value passed without c_left.
                            cmd.Parameters.AddWithValue("@Langtext", Langtext)
                            cmd.Parameters.AddWithValue("@BruttoPreis", BruttoPreis)
                            cmd.Parameters.AddWithValue("@NettoPreis", NettoPreis)
                            cmd.Parameters.AddWithValue("@Rabatt", Rabatt)
                            cmd.Parameters.AddWithValue("@PE", PE)
                            cmd.Parameters.AddWithValue("@VPE", VPE)
                            cmd.Parameters.AddWithValue("@EK", EK)
                            cmd.Parameters.AddWithValue("@Aufschlag", Aufschlag)
                            cmd.Parameters.AddWithValue("@VK2", VK2)
                            cmd.Parameters.AddWithValue("@VKInclMwSt", VKInclMwSt)
                            cmd.Parameters.AddWithValue("@KzKasse", KzKasse)
                            CmdPars_AddDate(cmd, "Stand", Stand)
                            Try
                                conn.Open()
                                cmd.ExecuteNonQuery()
                                conn.Close()
                                ret = True
                            Catch ex As Exception
                                ' When ExecuteNonQuery fails after Open, the connection is closed
                                ' here before the error is reported; the Using block then disposes
                                ' it.
                                If conn.State <> ConnectionState.Closed Then conn.Close()
                                msgError(ex)
                            End Try
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand(sqlAcc, conn)
                            ' OleDb ignores the parameter names and binds by the order of the Add
                            ' calls. This order must therefore follow Cols exactly, with IdentNr
                            ' added before the columns for Insert and after them for Update.
                            If bKeyFirst Then cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(IdentNr, 20)
                            cmd.Parameters.Add("@ArtikelNr", OleDb.OleDbType.VarChar).Value = c_left(ArtikelNr, 50)
                            cmd.Parameters.Add("@LfKennz", OleDb.OleDbType.VarChar).Value = c_left(LfKennz, 10)
                            cmd.Parameters.Add("@Grp", OleDb.OleDbType.VarChar).Value = c_left(Grp, 20)
                            cmd.Parameters.Add("@Kurztext1", OleDb.OleDbType.VarChar).Value = c_left(Kurztext1, 40)
                            cmd.Parameters.Add("@Kurztext2", OleDb.OleDbType.VarChar).Value = c_left(Kurztext2, 40)
                            cmd.Parameters.Add("@Langtext", OleDb.OleDbType.LongVarChar).Value = Langtext
                            cmd.Parameters.Add("@BruttoPreis", OleDb.OleDbType.Double).Value = BruttoPreis
                            cmd.Parameters.Add("@NettoPreis", OleDb.OleDbType.Double).Value = NettoPreis
                            cmd.Parameters.Add("@Rabatt", OleDb.OleDbType.Double).Value = Rabatt
                            cmd.Parameters.Add("@PE", OleDb.OleDbType.Double).Value = PE
                            cmd.Parameters.Add("@VPE", OleDb.OleDbType.Double).Value = VPE
                            cmd.Parameters.Add("@EK", OleDb.OleDbType.Double).Value = EK
                            cmd.Parameters.Add("@Aufschlag", OleDb.OleDbType.Double).Value = Aufschlag
                            cmd.Parameters.Add("@VK2", OleDb.OleDbType.Double).Value = VK2
                            cmd.Parameters.Add("@VKInclMwSt", OleDb.OleDbType.Double).Value = VKInclMwSt
                            cmd.Parameters.Add("@KzKasse", OleDb.OleDbType.Boolean).Value = KzKasse
                            ' Stand is added after KzKasse, matching its last place in Cols.
                            ' Adding a column means extending Cols and inserting its parameter at
                            ' the same position here.
                            CmdPars_AddDate(cmd, "Stand", Stand)
                            If Not bKeyFirst Then cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(IdentNr, 20)
                            Try
                                conn.Open()
                                cmd.ExecuteNonQuery()
                                conn.Close()
                                ret = True
                            Catch ex As Exception
                                If conn.State <> ConnectionState.Closed Then conn.Close()
                                msgError(ex)
                            End Try
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            ' This outer handler catches errors raised before the inner Try, such as while getting
            ' the connection or adding parameters; ret then stays False.
            msgError(ex)
        End Try
        Return ret
    End Function

End Class
