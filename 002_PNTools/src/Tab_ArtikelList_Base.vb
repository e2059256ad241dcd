Imports MySql.Data.MySqlClient

''' <summary>
''' Article rows (Artikel, DB group MATERIAL) for a raw SQL filter and order.
''' </summary>
Public MustInherit Class Tab_ArtikelList_Base
    ''' <summary>
    ''' DBGrp is passed only to DB_Check_Init; the query itself always goes through dbMaterial.
    ''' </summary>
    Public Property DBGrp As String = "MATERIAL"
    Public Property Items As New List(Of Tab_Artikel)

    Public Sub New(sFilter As String, Optional sOrderBy As String = "")
        Try
            DB_Check_Init(DBGrp)
            Dim SQL As String = "SELECT * FROM Artikel"
            ' sFilter and sOrderBy go into the SQL exactly as written, so they must be valid for
            ' the active database; an empty filter loads every article.
            If c_len(sFilter) Then SQL &= " WHERE " & sFilter
            If Len(sOrderBy) Then SQL &= " ORDER BY " & sOrderBy
            Dim dt As New DataTable
            ' ok stays False when no connection is returned or the DT_FromSQL call fails, which
            ' leaves Items empty. Errors reach only msgError, so an empty list means either no
            ' rows or a failure.
            Dim ok As Boolean
            If dbMaterial.IsMySQL Then
                Dim conn As MySqlConnection = dbMaterial.getConnMySQL()
                If Not IsNothing(conn) Then ok = DT_FromSQL_MySQL(conn, dt, SQL, "Artikel", "Artikel")
            Else
                Dim conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                If Not IsNothing(conn) Then ok = DT_FromSQL_Access(conn, dt, SQL, "Artikel", "Artikel")
            End If
            If ok Then
                ' Each row becomes its own Tab_Artikel, filled by LoadRow, in the order the query
                ' returned.
                For Each dr As DataRow In dt.Rows
                    Dim tab As New Tab_Artikel()
                    tab.LoadRow(dr)
                    Items.Add(tab)
                Next
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

End Class
