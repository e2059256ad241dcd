Imports MySql.Data.MySqlClient

''' <summary>
''' One setting of the table ini, by group and variable (SetTabINI in modDB).
''' </summary>
Public Class Tab_INI
    ''' <summary>
    ''' DBGrp is the group name given to DB_Check_Init in the constructor. All reads and writes
    ''' below then go through dbHWINI, whose IsMySQL flag picks the backend.
    ''' </summary>
    Public Property DBGrp As String = "HWINI"
    Public Property TableName As String = TAB_NAME_INI
    ''' <summary>
    ''' NoMatch stays True unless a read finds a row. That includes the cases where the connection
    ''' is Nothing or the read throws.
    ''' </summary>
    Public Property NoMatch As Boolean = True

    ''' <summary>
    ''' ID and Wert keep their defaults 0 and "" when no row matches Grp and Var.
    ''' </summary>
    Public Property ID As Integer = 0
    Public Property Grp As String = ""
    Public Property Var As String = ""
    Public Property Wert As String = ""

    ''' <summary>
    ''' Grp and Var are set before the read because both read methods bind them as parameters. An
    ''' exception anywhere, DB_Check_Init included, goes to msgError and leaves NoMatch True.
    ''' </summary>
    Sub New(ByVal _Grp As String, ByVal _Var As String)
        Try
            DB_Check_Init(DBGrp)
            Grp = _Grp
            Var = _Var
            If dbHWINI.IsMySQL Then
                ReadMySQL()
            Else
                ReadAccess()
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    Private Sub ReadAccess()
        Using conn As OleDb.OleDbConnection = dbHWINI.getConnOleDB()
            If Not IsNothing(conn) Then
                ' OleDb binds the ? placeholders by position, so the parameters must be added as
                ' Grp then Var, as in the WHERE clause. Their names are only labels.
                Using cmd As New OleDb.OleDbCommand("SELECT * FROM " & TableName & " WHERE [Grp] = ? AND [Var] = ?", conn)
                    cmd.Parameters.Add("@Grp", OleDb.OleDbType.VarChar).Value = Grp
                    cmd.Parameters.Add("@Var", OleDb.OleDbType.VarChar).Value = Var
                    conn.Open()
                    Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                    ' Only the first matching row is taken; further rows with the same Grp and Var
                    ' are ignored.
                    If rdr.Read() Then
                        ID = Col_int(rdr, "ID")
                        Wert = Col_Str(rdr, "Wert")
                        NoMatch = False
                    End If
                    conn.Close()
                End Using
            End If
        End Using
    End Sub

    Private Sub ReadMySQL()
        Using conn As MySqlConnection = dbHWINI.getConnMySQL()
            If Not IsNothing(conn) Then
                ' MySQL binds the parameters by the names @Grp and @Var, so here their order
                ' doesn't matter.
                Using cmd As New MySqlCommand("SELECT * FROM " & TableName & " WHERE `Grp` = @Grp AND `Var` = @Var", conn)
                    cmd.Parameters.AddWithValue("@Grp", Grp)
                    cmd.Parameters.AddWithValue("@Var", Var)
                    conn.Open()
                    Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                    If rdr.Read() Then
                        ID = Col_int(rdr, "ID")
                        Wert = Col_Str(rdr, "Wert")
                        NoMatch = False
                    End If
                    conn.Close()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Execute adds the parameters as Wert, Grp, Var, so the INSERT lists Wert first to match the
    ''' positional ? of the Access text.
    ''' </summary>
    Public Function Insert() As Boolean
        Return Execute("INSERT INTO " & TableName & " ([Wert], [Grp], [Var]) VALUES (?, ?, ?)",
                       "INSERT INTO " & TableName & " (`Wert`, `Grp`, `Var`) VALUES (@Wert, @Grp, @Var)")
    End Function

    ''' <summary>
    ''' Sets Wert in every row with this Grp and Var. It returns True even when no row matches,
    ''' since Execute ignores the count of changed rows.
    ''' </summary>
    Public Function Update() As Boolean
        Return Execute("UPDATE " & TableName & " SET [Wert] = ? WHERE [Grp] = ? AND [Var] = ?",
                       "UPDATE " & TableName & " SET `Wert` = @Wert WHERE `Grp` = @Grp AND `Var` = @Var")
    End Function

    ''' <summary>Runs the statement of the active backend with the parameters Wert, Grp, Var in that order.</summary>
    Private Function Execute(sqlAccess As String, sqlMySQL As String) As Boolean
        ' ret becomes True only after ExecuteNonQuery returns without an exception. Any failure is
        ' reported through msgError and gives False.
        Dim ret As Boolean = False
        Try
            If dbHWINI.IsMySQL Then
                Using conn As MySqlConnection = dbHWINI.getConnMySQL()
                    Using cmd As New MySqlCommand(sqlMySQL, conn)
                        cmd.Parameters.AddWithValue("@Wert", Wert)
                        cmd.Parameters.AddWithValue("@Grp", Grp)
                        cmd.Parameters.AddWithValue("@Var", Var)
                        conn.Open()
                        cmd.ExecuteNonQuery()
                        conn.Close()
                        ret = True
                    End Using
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbHWINI.getConnOleDB()
                    Using cmd As New OleDb.OleDbCommand(sqlAccess, conn)
                        ' Wert is bound as LongVarChar, the long text type, while Grp and Var stay
                        ' VarChar.
                        cmd.Parameters.Add("@Wert", OleDb.OleDbType.LongVarChar).Value = Wert
                        cmd.Parameters.Add("@Grp", OleDb.OleDbType.VarChar).Value = Grp
                        cmd.Parameters.Add("@Var", OleDb.OleDbType.VarChar).Value = Var
                        conn.Open()
                        cmd.ExecuteNonQuery()
                        conn.Close()
                        ret = True
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function
End Class
