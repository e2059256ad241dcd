Imports MySql.Data.MySqlClient

''' <summary>
''' One supplier row (LF, DB group ADRESSEN) with its OMD access settings; read only.
''' </summary>
Public Class Tab_LF
    ''' <summary>
    ''' The group name checked by DB_Check_Init; the queries then go through dbAdressen.
    ''' </summary>
    Public Property DBGrp As String = "ADRESSEN"
    Public Property TableName As String = "LF"
    ''' <summary>
    ''' NoMatch starts False here, but Read sets it True before querying, so after the constructor
    ''' it shows the result of the lookup.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    Public Property LFNr As Integer = 0
    Public Property Kennzeichen As String = ""
    Public Property KundenNr As String = ""
    Public Property OMD_Support As Boolean = False
    Public Property OMD_Url As String = ""
    Public Property OMD_UrlToken As String = ""
    Public Property OMD_LFGrp As String = ""
    Public Property OMD_Client_ID As String = ""
    Public Property OMD_Client_Secret As String = ""

    ''' <summary>
    ''' Stores the number and loads the row. Errors are reported by msgError and leave the OMD
    ''' fields at their defaults.
    ''' </summary>
    Sub New(ByVal _LFNr As Integer)
        Try
            DB_Check_Init(DBGrp)
            LFNr = _LFNr
            Read(LFNr)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Read can be called again for another supplier. Fields are overwritten only when a row is
    ''' found, so after a miss they keep the values of an earlier read.
    ''' </summary>
    Public Function Read(ByVal _LFNr As Integer) As Boolean
        Try
            NoMatch = True
            LFNr = _LFNr
            ' The rows are loaded into a DataTable by a data adapter, which opens and closes the
            ' connection itself.
            Dim dt As New DataTable
            If dbAdressen.IsMySQL Then
                Using conn As MySqlConnection = dbAdressen.getConnMySQL()
                    If Not IsNothing(conn) Then
                        Using cmd As New MySqlCommand("SELECT * FROM `" & TableName & "` WHERE `LFNr` = @LFNr", conn)
                            cmd.Parameters.AddWithValue("@LFNr", LFNr)
                            Using da As New MySqlDataAdapter(cmd)
                                da.Fill(dt)
                            End Using
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbAdressen.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand("SELECT * FROM [" & TableName & "] WHERE [LFNr] = ?", conn)
                            ' OleDb binds the ? by position; the name @LFNr is only a label.
                            cmd.Parameters.Add("@LFNr", OleDb.OleDbType.Integer).Value = LFNr
                            Using da As New OleDb.OleDbDataAdapter(cmd)
                                da.Fill(dt)
                            End Using
                        End Using
                    End If
                End Using
            End If
            If DT_HasRows(dt) Then
                ' If LFNr matches more than one row, only the first is used.
                Dim dr As DataRow = dt.Rows(0)
                Kennzeichen = Col_Str(dr, "Kennzeichen")
                KundenNr = Col_Str(dr, "KundenNr")
                OMD_Support = Col_bool(dr, "OMD_Support")
                OMD_Url = Col_Str(dr, "OMD_Url")
                OMD_UrlToken = Col_Str(dr, "OMD_UrlToken")
                OMD_LFGrp = Col_Str(dr, "OMD_LFGrp")
                OMD_Client_ID = Col_Str(dr, "OMD_Client_ID")
                OMD_Client_Secret = Col_Str(dr, "OMD_Client_Secret")
                NoMatch = False
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        ' True exactly when a row was found. An exception leaves NoMatch True, so it also gives
        ' False.
        Return Not NoMatch
    End Function

End Class
