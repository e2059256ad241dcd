Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

''' <summary>
''' Payments of a SEPA payment order (LfZahlAuftragSepaPos, DB BESTELL); sFilter is WHERE text.
''' </summary>
Public Class Tab_LfZahlAuftragSepaPosList
    Public Property DBGrp As String = "BESTELL"
    ''' <summary>
    ''' OK mirrors the result of the last Fill. It stays False if the constructor failed before
    ''' Fill.
    ''' </summary>
    Public Property OK As Boolean = False
    ''' <summary>
    ''' Items is cleared at the start of every Fill, so a refill replaces the list instead of
    ''' appending to it.
    ''' </summary>
    Public Property Items As New List(Of Tab_LfZahlAuftragSepaPos)

    ''' <summary>
    ''' One list of column names, quoted for the active backend in Fill. The names must be separated
    ''' by exactly ", ".
    ''' </summary>
    Private Const COLS As String = "ID, PmtId, Betrag_EUR, Name, PmtIBAN, PmtBIC, VZ, MndtId, MndtDt, StatusInfo, Success"

    Public Sub New(sFilter As String, Optional sOrderBy As String = "")
        Try
            modDB.DB_Check_Init(DBGrp)
            Fill(sFilter, sOrderBy)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    Public Function Fill(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim bReturn As Boolean = False
        Try
            Items.Clear()
            Dim bMySQL As Boolean = dbBestell.IsMySQL
            ' For example "ID, PmtId" becomes `ID`, `PmtId` for MySQL and [ID], [PmtId] for
            ' Access. The outer quote characters are added around the joined result.
            Dim SQL As String = "SELECT " & If(bMySQL, "`" & COLS.Replace(", ", "`, `") & "`", "[" & COLS.Replace(", ", "], [") & "]") &
                                " FROM " & TAB_NAME_LfZahlAuftragSepaPos
            ' c_len returns the length, and any nonzero length counts as True, so an empty or
            ' Nothing filter adds no WHERE. sFilter is inserted as given, so it must use the
            ' active backend's quoting.
            If c_len(sFilter) Then SQL += " WHERE " & sFilter
            ' An empty sOrderBy has length 0 and adds no ORDER BY.
            If Len(sOrderBy) Then SQL += " ORDER BY " & sOrderBy
            Dim dt As New DataTable
            If bMySQL Then
                Dim Conn As MySqlConnection = dbBestell.getConnMySQL()
                ' If the connection is Nothing, bReturn stays False and Items stays empty.
                If Not IsNothing(Conn) Then bReturn = DT_FromSQL_MySQL(Conn, dt, SQL, TAB_NAME_LfZahlAuftragSepaPos, TAB_NAME_LfZahlAuftragSepaPos)
            Else
                Dim Conn As OleDbConnection = dbBestell.getConnOleDB()
                If Not IsNothing(Conn) Then bReturn = DT_FromSQL_Access(Conn, dt, SQL, TAB_NAME_LfZahlAuftragSepaPos, TAB_NAME_LfZahlAuftragSepaPos)
            End If
            If bReturn Then
                For Each dr As DataRow In dt.Rows
                    ' Each item is a new Tab_LfZahlAuftragSepaPos, whose constructor calls
                    ' DB_Check_Init again before the fields are copied from the row.
                    Dim p = New Tab_LfZahlAuftragSepaPos()
                    p.ID = Col_int(dr, "ID")
                    p.PmtId = Col_Str(dr, "PmtId")
                    p.Betrag_EUR = Col_dbl(dr, "Betrag_EUR")
                    p.Name = Col_Str(dr, "Name")
                    p.PmtIBAN = Col_Str(dr, "PmtIBAN")
                    p.PmtBIC = Col_Str(dr, "PmtBIC")
                    p.VZ = Col_Str(dr, "VZ")
                    p.MndtId = Col_Str(dr, "MndtId")
                    p.MndtDt = Col_date(dr, "MndtDt")
                    p.StatusInfo = Col_Str(dr, "StatusInfo")
                    p.Success = Col_int(dr, "Success")
                    Items.Add(p)
                Next
            End If
            OK = bReturn
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bReturn
    End Function

End Class
