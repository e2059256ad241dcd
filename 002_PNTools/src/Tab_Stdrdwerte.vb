Imports MySql.Data.MySqlClient

''' <summary>
''' One standard value of the table StdrdWerte by its field name (SetStdWert in modDB; the OMD
''' prices and token cache through getWert and setWert).
''' </summary>
Public Class Tab_Stdrdwerte
    ''' <summary>
    ''' The group name checked by DB_Check_Init; all access goes through dbHWINI.
    ''' </summary>
    Public Property DBGrp As String = "HWINI"
    Public Property TableName As String = TAB_NAME_StdrdWerte
    ''' <summary>
    ''' NoMatch stays True until a row with this Feld is found.
    ''' </summary>
    Public Property NoMatch As Boolean = True

    Public Property Feld As String = ""
    Public Property Wert As String = ""

    ''' <summary>
    ''' The lookup runs inside the constructor. Any exception, DB_Check_Init included, is passed to
    ''' msgError and leaves Wert "" and NoMatch True.
    ''' </summary>
    Sub New(ByVal _Feld As String)
        Try
            DB_Check_Init(DBGrp)
            Feld = _Feld
            If dbHWINI.IsMySQL Then
                Using conn As MySqlConnection = dbHWINI.getConnMySQL()
                    ' Only Wert is selected, since Feld is already known.
                    Using cmd As New MySqlCommand("SELECT `Wert` FROM " & TableName & " WHERE `Feld` = @Feld", conn)
                        cmd.Parameters.AddWithValue("@Feld", Feld)
                        conn.Open()
                        Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                        ' Only the first row with this Feld is read.
                        If rdr.Read() Then
                            Wert = Col_Str(rdr, "Wert")
                            NoMatch = False
                        End If
                        conn.Close()
                    End Using
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbHWINI.getConnOleDB()
                    Using cmd As New OleDb.OleDbCommand("SELECT [Wert] FROM " & TableName & " WHERE [Feld] = ?", conn)
                        cmd.Parameters.Add("@Feld", OleDb.OleDbType.VarChar).Value = Feld
                        conn.Open()
                        Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            Wert = Col_Str(rdr, "Wert")
                            NoMatch = False
                        End If
                        conn.Close()
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call builds a new instance and so queries the database again. A missing field returns
    ''' "", the same as a stored empty value.
    ''' </summary>
    Public Shared Function getWert(ByVal sFeld As String) As String
        Return New Tab_Stdrdwerte(sFeld).Wert
    End Function

    ''' <summary>
    ''' Writing goes through SetStdWert in modDB, not through Insert or Update of this class.
    ''' </summary>
    Public Shared Function setWert(ByVal sFeld As String, ByVal sWert As String) As Boolean
        Return SetStdWert(sFeld, sWert)
    End Function

    ''' <summary>
    ''' Wert comes before Feld to match the order in which Execute adds the parameters, which the
    ''' Access ? placeholders require.
    ''' </summary>
    Public Function Insert() As Boolean
        Return Execute("INSERT INTO " & TableName & " ([Wert], [Feld]) VALUES (?, ?)",
                       "INSERT INTO " & TableName & " (`Wert`, `Feld`) VALUES (@Wert, @Feld)")
    End Function

    ''' <summary>
    ''' Sets Wert in every row with this Feld. It returns True even when no row matches.
    ''' </summary>
    Public Function Update() As Boolean
        Return Execute("UPDATE " & TableName & " SET [Wert] = ? WHERE [Feld] = ?",
                       "UPDATE " & TableName & " SET `Wert` = @Wert WHERE `Feld` = @Feld")
    End Function

    ''' <summary>Runs the statement of the active backend with the parameters Wert, Feld in that order.</summary>
    Private Function Execute(sqlAccess As String, sqlMySQL As String) As Boolean
        ' ret becomes True only when ExecuteNonQuery returned without an exception.
        Dim ret As Boolean = False
        Try
            If dbHWINI.IsMySQL Then
                Using conn As MySqlConnection = dbHWINI.getConnMySQL()
                    Using cmd As New MySqlCommand(sqlMySQL, conn)
                        cmd.Parameters.AddWithValue("@Wert", Wert)
                        cmd.Parameters.AddWithValue("@Feld", Feld)
                        conn.Open()
                        cmd.ExecuteNonQuery()
                        conn.Close()
                        ret = True
                    End Using
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbHWINI.getConnOleDB()
                    Using cmd As New OleDb.OleDbCommand(sqlAccess, conn)
                        ' Wert is bound as the long text type, Feld as VarChar, and in the order
                        ' the ? placeholders expect.
                        cmd.Parameters.Add("@Wert", OleDb.OleDbType.LongVarChar).Value = Wert
                        cmd.Parameters.Add("@Feld", OleDb.OleDbType.VarChar).Value = Feld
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
