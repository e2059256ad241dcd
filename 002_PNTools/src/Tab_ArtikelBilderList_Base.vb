' Loads rows of the ArtikelBilder table into a list of Tab_ArtikelBilder objects. The constructor
' prepares the MATERIAL database group and calls Fill, which picks the MySQL or Access path from
' dbMaterial.IsMySQL. Each path clears Items and OK and builds a SELECT of ID, IdentNr, BildID and
' BildSize with optional WHERE and ORDER BY text. It then hands that SQL to its _U method, which
' runs the query into a DataTable and copies each row into a new object. Errors are passed to
' msgError rather than thrown, so callers learn about failure only from OK or the returned
' Boolean.
Imports System.Data.OleDb

Public MustInherit Class Tab_ArtikelBilderList_Base

    ''' <summary>
    ''' Read in the constructor before Fill runs; field initialisers run before the constructor
    ''' body, so it already holds "MATERIAL" there.
    ''' </summary>
    Public Property DBGrp As String = "MATERIAL"

    ''' <summary>
    ''' Set to False at the start of Fill_MySQL and Fill_Access and to their result at the end; the
    ''' public _U methods leave it alone.
    ''' </summary>
    Public Property OK As Boolean = False
    Public Property Items As New List(Of Tab_ArtikelBilder)

    ''' <summary>
    ''' Loads immediately: after New returns, Items holds the rows and OK tells whether the query
    ''' ran, since a failure is reported via msgError and not thrown.
    ''' </summary>
    Public Sub New(ByVal sFilter As String, Optional ByVal sOrderBy As String = "")

        Dim sFN As String = "Sub Tab_ArtikelBilderList.new " & sFilter

        Try
            Call DB_Check_Init(DBGrp)
            Fill(sFilter, sOrderBy)
        Catch ex As Exception
            msgError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False only when the dispatch itself throws; otherwise it passes on the chosen path's
    ''' result.
    ''' </summary>
    Public Function Fill(ByVal sFilter As String, Optional ByVal sOrderBy As String = "") As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilderList.Fill "
        Fill = False
        Try
            If dbMaterial.IsMySQL = True Then
                Fill = Fill_MySQL(sFilter, sOrderBy)
            Else
                Fill = Fill_Access(sFilter, sOrderBy)
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    'Alle Datensätze abfragen
    Private Function Fill_MySQL(ByVal sFilter As String, Optional ByVal sOrderBy As String = "") As Boolean
        ' sFilter and sOrderBy are pasted into the SQL text unchanged, so they have to be valid
        ' MySQL fragments.
        Dim sFN As String = "Function Tab_ArtikelBilderList.Fill " & sFilter

        Fill_MySQL = False
        Try
            OK = False
            ' Cleared before the query, so a failed or empty result leaves no old rows;
            ' Fill_MySQL_U itself only appends.
            Items.Clear()

            ' Example: sFilter "IdentNr = 'A1'" and sOrderBy "BildID" give "SELECT ... FROM
            ' ArtikelBilder  WHERE IdentNr = 'A1' ORDER BY BildID"; two empty strings leave the
            ' bare SELECT of the whole table.
            Dim SQL As String = "SELECT `ID`, `IdentNr`, `BildID`, `BildSize`  FROM ArtikelBilder "
            If c_len(sFilter) <> 0 Then
                SQL = SQL & " WHERE " & sFilter
            End If

            If Len(sOrderBy) <> 0 Then
                SQL = SQL & " ORDER BY " & sOrderBy
            End If

            Fill_MySQL = Fill_MySQL_U(SQL)
            OK = Fill_MySQL
        Catch ex As Exception
            msgError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Public entry for any SQL whose result has ID, IdentNr, BildID and BildSize columns. It
    ''' appends to Items without clearing and doesn't touch OK. It returns False when no connection
    ''' is available or DT_FromSQL_MySQL fails, and an exception mid-loop keeps the rows added so
    ''' far.
    ''' </summary>
    Public Function Fill_MySQL_U(ByVal SQL As String) As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilderList.Fill_U "
        Fill_MySQL_U = False

        Try
            Dim dt As New DataTable
            Dim conn = dbMaterial.getConnMySQL()
            If IsNothing(conn) = False Then
                If DT_FromSQL_MySQL(conn, dt, SQL, "ArtikelBilder", "ArtikelBilder") Then
                    For Each row In dt.Rows
                        ' Built with the parameterless constructor, so each row object runs
                        ' DB_Check_Init again.
                        Dim tmp As New Tab_ArtikelBilder

                        tmp.ID = c_int(row.Item("ID"))
                        tmp.IdentNr = c_str(row.Item("IdentNr"))
                        tmp.BildID = c_int(row.Item("BildID"))
                        tmp.BildSize = c_dbl(row.Item("BildSize"))

                        Items.Add(tmp)
                    Next
                    ' True even for zero rows; only a missing connection, a failed query or an
                    ' exception give False.
                    Fill_MySQL_U = True
                End If
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function


    ''' <summary>
    ''' Same steps as Fill_MySQL, but the column list uses Access bracket quoting and the query goes
    ''' through Fill_Access_U over OleDb.
    ''' </summary>
    Private Function Fill_Access(ByVal sFilter As String, Optional ByVal sOrderBy As String = "") As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilderList.Fill_Access " & sFilter

        Fill_Access = False
        Try
            OK = False
            Items.Clear()

            Dim SQL As String = "SELECT [ID], [IdentNr], [BildID], [BildSize]  FROM ArtikelBilder "
            If c_len(sFilter) <> 0 Then
                SQL = SQL & " WHERE " & sFilter
            End If

            If Len(sOrderBy) <> 0 Then
                SQL = SQL & " ORDER BY " & sOrderBy
            End If

            Fill_Access = Fill_Access_U(SQL)
            OK = Fill_Access
        Catch ex As Exception
            msgError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Access counterpart of Fill_MySQL_U with the same row mapping: it appends to Items, leaves OK
    ''' unchanged and returns False on a missing connection or failed query.
    ''' </summary>
    Public Function Fill_Access_U(ByVal SQL As String) As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilderList.Fill_Access_U "
        Fill_Access_U = False

        Try
            Dim dt As New DataTable
            Dim conn = dbMaterial.getConnOleDB()
            If IsNothing(conn) = False Then
                If DT_FromSQL_Access(conn, dt, SQL, "ArtikelBilder", "ArtikelBilder") Then
                    For Each row In dt.Rows
                        Dim tmp As New Tab_ArtikelBilder

                        tmp.ID = c_int(row.Item("ID"))
                        tmp.IdentNr = c_str(row.Item("IdentNr"))
                        tmp.BildID = c_int(row.Item("BildID"))
                        tmp.BildSize = c_dbl(row.Item("BildSize"))

                        Items.Add(tmp)
                    Next
                    Fill_Access_U = True
                End If
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

End Class
