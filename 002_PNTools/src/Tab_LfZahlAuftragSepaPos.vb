Imports MySql.Data.MySqlClient

''' <summary>
''' One payment of a SEPA payment order (LfZahlAuftragSepaPos, DB BESTELL); Update writes back
''' StatusInfo and Success.
''' </summary>
Public Class Tab_LfZahlAuftragSepaPos
    ''' <summary>
    ''' The group name checked by DB_Check_Init; the updates go through dbBestell.
    ''' </summary>
    Public Property DBGrp As String = "BESTELL"
    Public Property TableName As String = TAB_NAME_LfZahlAuftragSepaPos

    ''' <summary>
    ''' ID is the key in the WHERE clause of Update, so it must be set
    ''' (Tab_LfZahlAuftragSepaPosList.Fill does this) before Update is called.
    ''' </summary>
    Public Property ID As Integer = 0
    Public Property PmtId As String = ""
    Public Property Betrag_EUR As Double = 0
    Public Property Name As String = ""
    Public Property PmtIBAN As String = ""
    Public Property PmtBIC As String = ""
    Public Property VZ As String = ""
    Public Property MndtId As String = ""
    Public Property MndtDt As Date
    ''' <summary>
    ''' StatusInfo may be any length, but Update writes only its first 255 characters.
    ''' </summary>
    Public Property StatusInfo As String = ""
    Public Property Success As Integer = 0

    ''' <summary>
    ''' The constructor only checks the database group and reads nothing; the fields are filled by
    ''' the caller.
    ''' </summary>
    Sub New()
        DB_Check_Init(DBGrp)
    End Sub

    ''' <summary>
    ''' Chooses the backend by dbBestell.IsMySQL. It returns True whenever the statement ran without
    ''' an exception, even if no row has this ID.
    ''' </summary>
    Public Function Update() As Boolean
        Dim ret As Boolean = False
        Try
            If dbBestell.IsMySQL Then
                ret = UpdateMySQL()
            Else
                ret = UpdateAccess()
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Only StatusInfo and Success are written back; changes to the other fields are not saved.
    ''' </summary>
    Private Function UpdateAccess() As Boolean
        Dim ret As Boolean = False
        Try
            Using conn As OleDb.OleDbConnection = dbBestell.getConnOleDB()
                If Not IsNothing(conn) Then
                    Using cmd As New OleDb.OleDbCommand("UPDATE [" & TableName & "] SET [StatusInfo] = ?, [Success] = ? WHERE [ID] = ?", conn)
                        ' The parameters follow the ? positions: StatusInfo, Success, ID. c_left
                        ' cuts the text, so a 300-character message is stored as its first 255
                        ' characters, and Nothing becomes "" through c_str.
                        cmd.Parameters.Add("@StatusInfo", OleDb.OleDbType.VarChar).Value = c_left(StatusInfo, 255)
                        cmd.Parameters.Add("@Success", OleDb.OleDbType.Integer).Value = Success
                        cmd.Parameters.Add("@ID", OleDb.OleDbType.Integer).Value = ID
                        Try
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            ' On failure the connection is closed before the error is reported,
                            ' and ret stays False.
                            If conn.State <> ConnectionState.Closed Then conn.Close()
                            msgError(ex)
                        End Try
                    End Using
                End If
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function

    Private Function UpdateMySQL() As Boolean
        Dim ret As Boolean = False
        Try
            Using conn As MySqlConnection = dbBestell.getConnMySQL()
                If Not IsNothing(conn) Then
                    ' MySQL binds the parameters by name, so their order here doesn't matter; the
                    ' text is cut to 255 characters as for Access.
                    Using cmd As New MySqlCommand("UPDATE `" & TableName & "` SET `StatusInfo` = @StatusInfo, `Success` = @Success WHERE `ID` = @ID", conn)
                        cmd.Parameters.AddWithValue("@StatusInfo", c_left(StatusInfo, 255))
                        cmd.Parameters.AddWithValue("@Success", Success)
                        cmd.Parameters.AddWithValue("@ID", ID)
                        Try
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            ' Same cleanup as the Access path: close the connection if open,
                            ' report the error, return False.
                            If conn.State <> ConnectionState.Closed Then conn.Close()
                            msgError(ex)
                        End Try
                    End Using
                End If
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function

End Class
