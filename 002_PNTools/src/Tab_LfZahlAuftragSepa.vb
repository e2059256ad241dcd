Imports MySql.Data.MySqlClient

''' <summary>
''' Header of a SEPA payment order (LfZahlAuftragSepa, DB BESTELL), read by Cmd01_SEPA.SEPA_Ausgeben.
''' </summary>
Public Class Tab_LfZahlAuftragSepa
    ''' <summary>
    ''' The group name checked by DB_Check_Init; the reads go through dbBestell.
    ''' </summary>
    Public Property DBGrp As String = "BESTELL"
    Public Property TableName As String = TAB_NAME_LfZahlAuftragSepa
    ''' <summary>
    ''' NoMatch stays True until a read finds the row with this ID.
    ''' </summary>
    Public Property NoMatch As Boolean = True

    Public Property ID As Integer = 0
    Public Property Art As Integer = 0
    Public Property AG_Name_1 As String = ""
    Public Property AG_Name_2 As String = ""
    Public Property AG_IBAN As String = ""
    Public Property AG_BIC As String = ""
    Public Property PmtInfId As String = ""
    ''' <summary>
    ''' DatAusfuehrung has no initializer, so it keeps Date's default value when no row is found.
    ''' </summary>
    Public Property DatAusfuehrung As Date
    Public Property CdtrId As String = ""
    Public Property LcCode As String = ""
    Public Property SeqType As String = ""

    ''' <summary>
    ''' The read is chosen by dbBestell.IsMySQL. The Boolean result of ReadAccess or ReadMySQL is
    ''' discarded, so callers test NoMatch instead.
    ''' </summary>
    Sub New(ByVal _ID As Integer)
        Try
            DB_Check_Init(DBGrp)
            ID = _ID
            If dbBestell.IsMySQL Then
                ReadMySQL()
            Else
                ReadAccess()
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ReadAccess and ReadMySQL map the same columns; they differ only in quoting and parameter
    ''' style.
    ''' </summary>
    Private Function ReadAccess() As Boolean
        Try
            NoMatch = True
            Using conn As OleDb.OleDbConnection = dbBestell.getConnOleDB()
                If Not IsNothing(conn) Then
                    Using cmd As New OleDb.OleDbCommand("SELECT * FROM [" & TableName & "] WHERE [ID] = ?", conn)
                        cmd.Parameters.Add("@ID", OleDb.OleDbType.Integer).Value = ID
                        ' The inner Try reports failures from opening or reading, so the Using
                        ' blocks still dispose the command and connection. The outer Try covers
                        ' getting the connection and building the command.
                        Try
                            conn.Open()
                            Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                            ' The loop reads at most one row because Exit While leaves it after
                            ' the first. With no row the body never runs and NoMatch stays True.
                            While rdr.Read()
                                Art = Col_int(rdr, "Art")
                                AG_Name_1 = Col_Str(rdr, "AG_Name_1")
                                AG_Name_2 = Col_Str(rdr, "AG_Name_2")
                                AG_IBAN = Col_Str(rdr, "AG_IBAN")
                                AG_BIC = Col_Str(rdr, "AG_BIC")
                                PmtInfId = Col_Str(rdr, "PmtInfId")
                                DatAusfuehrung = Col_date(rdr, "DatAusfuehrung")
                                CdtrId = Col_Str(rdr, "CdtrId")
                                LcCode = Col_Str(rdr, "LcCode")
                                SeqType = Col_Str(rdr, "SeqType")
                                NoMatch = False
                                Exit While
                            End While
                            ' Close runs only when reading succeeded; after an exception the
                            ' connection is closed when the Using block disposes it.
                            conn.Close()
                        Catch ex As Exception
                            msgError(ex)
                        End Try
                    End Using
                End If
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

    Private Function ReadMySQL() As Boolean
        Try
            NoMatch = True
            Using conn As MySqlConnection = dbBestell.getConnMySQL()
                If Not IsNothing(conn) Then
                    Using cmd As New MySqlCommand("SELECT * FROM `" & TableName & "` WHERE `ID` = @ID", conn)
                        cmd.Parameters.AddWithValue("@ID", ID)
                        Try
                            conn.Open()
                            Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                            ' As in ReadAccess, only the first row is read before Exit While.
                            While rdr.Read()
                                Art = Col_int(rdr, "Art")
                                AG_Name_1 = Col_Str(rdr, "AG_Name_1")
                                AG_Name_2 = Col_Str(rdr, "AG_Name_2")
                                AG_IBAN = Col_Str(rdr, "AG_IBAN")
                                AG_BIC = Col_Str(rdr, "AG_BIC")
                                PmtInfId = Col_Str(rdr, "PmtInfId")
                                DatAusfuehrung = Col_date(rdr, "DatAusfuehrung")
                                CdtrId = Col_Str(rdr, "CdtrId")
                                LcCode = Col_Str(rdr, "LcCode")
                                SeqType = Col_Str(rdr, "SeqType")
                                NoMatch = False
                                Exit While
                            End While
                            conn.Close()
                        Catch ex As Exception
                            msgError(ex)
                        End Try
                    End Using
                End If
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

End Class
