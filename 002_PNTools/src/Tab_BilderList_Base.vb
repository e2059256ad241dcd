' Loads rows of the Bilder table into a list of Tab_Bilder objects, from MySQL or Access depending
' on dbMaterial.IsMySQL. The constructor checks the database group, then calls Fill. Fill picks
' the backend, and Fill_MySQL or Fill_Access clears Items and builds a SELECT with that backend's
' identifier quoting. The _U methods run the SQL and map each row onto a new Tab_Bilder. OK
' reflects whether the last filtered fill succeeded; errors go to msgError and yield False.
Option Explicit On

Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

Public MustInherit Class Tab_BilderList_Base
    ''' <summary>
    ''' "MATERIAL"
    ''' </summary>
    ''' <returns>String</returns>
    Public Property DBGrp As String = "MATERIAL"
    ''' <summary>
    ''' request
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Property OK As Boolean = False
    ''' <summary>
    ''' Liste
    ''' </summary>
    ''' <returns>List(Of Tab_Bilder)</returns>
    Public Property Items As New List(Of Tab_Bilder)
    ''' <summary>
    ''' Liefert alle Einträge nach einem Filter, DB: DBMaterial
    ''' </summary>
    ''' <param name="sFilter">String</param>
    Public Sub New(sFilter As String, Optional sOrderBy As String = "")
        Dim sT As String = "Sub Tab_BilderList.new " & sFilter
        Try
            ' If either call throws, msgError reports it and the constructor still completes,
            ' leaving Items empty.
            modDB.DB_Check_Init(DBGrp)
            Fill(sFilter, sOrderBy)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Füllt die Eigenschaften aus der DB, Automatische Zuordnung ob MySQL oder Access
    ''' </summary>
    ''' <param name="sFilter"></param>
    ''' <param name="sOrderBy"></param>
    ''' <returns>Boolean</returns>
    Public Function Fill(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim sT As String = "Function Tab_BilderList.Fill "
        Dim bReturn As Boolean = False
        Try

            ' The backend is checked on every call, so the same list code serves both databases.
            If dbMaterial.IsMySQL Then
                bReturn = Fill_MySQL(sFilter, sOrderBy)
            Else
                bReturn = Fill_Access(sFilter, sOrderBy)
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
        Return bReturn
    End Function
#Region "MySQL"


    ''' <summary>
    ''' Füllt die Eigenschaften aus der DB, MySQL
    ''' </summary>
    ''' <param name="sFilter"></param>
    ''' <param name="sOrderBy"></param>
    ''' <returns>Boolean</returns>
    Private Function Fill_MySQL(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim sT As String = "Function Tab_BilderList.Fill " & sFilter
        Dim bReturn As Boolean = False
        Try
            OK = False
            Items.Clear()

            ' MySQL quotes identifiers with backticks. sFilter is inserted verbatim as the WHERE
            ' text, so it must already be valid SQL, such as "Bildname = '…'" as used by
            ' Tab_Bilder.Import.
            Dim SQL As String = "SELECT `ID`, `BildGrp`, `BildName`, `BildNameUser`, `Bild`, `BildPfad`, `BildType`, `KzExtern`, `Beschreibung`, `Size`, `KzSync`  FROM Bilder "
            ' An empty filter adds no WHERE and returns every row. An empty sOrderBy adds no ORDER
            ' BY.
            If c_len(sFilter) Then SQL += " WHERE " & sFilter
            If Len(sOrderBy) Then SQL += " ORDER BY " & sOrderBy
            bReturn = Fill_MySQL_U(SQL)
            OK = bReturn
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Füllt die Eigenschaften aus der DB, MySQL
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <returns>Boolean</returns>
    Public Function Fill_MySQL_U(SQL As String) As Boolean
        Dim sT As String = "Function Tab_BilderList.Fill_U "
        Dim bReturn As Boolean = False
        Try

            Dim dt As New DataTable
            Dim Conn As MySqlConnection = dbMaterial.getConnMySQL()

            ' With no connection the method returns False and adds nothing.
            If Not IsNothing(Conn) Then
                If DT_FromSQL_MySQL(Conn, dt, SQL, "Bilder", "Bilder") Then
                    ' Each field is converted with the c_ helpers, except Bild, which receives the
                    ' raw field object unconverted.
                    For Each dr In dt.Rows
                        Dim Tab_B = New Tab_Bilder()
                        Tab_B.ID = c_int(dr("ID"))
                        Tab_B.BildGrp = c_str(dr("BildGrp"))
                        Tab_B.BildName = c_str(dr("BildName"))
                        Tab_B.BildNameUser = c_str(dr("BildNameUser"))
                        Tab_B.Bild = dr("Bild")
                        Tab_B.BildPfad = c_str(dr("BildPfad"))
                        Tab_B.BildType = c_str(dr("BildType"))
                        Tab_B.KzExtern = c_bool(dr("KzExtern"))
                        Tab_B.Beschreibung = c_str(dr("Beschreibung"))
                        Tab_B.Size = c_dbl(dr("Size"))
                        Tab_B.KzSync = c_bool(dr("KzSync"))
                        Items.Add(Tab_B)
                    Next
                    ' True even when the query returned zero rows, so OK = True does not imply
                    ' Items has entries.
                    bReturn = True
                End If
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bReturn
    End Function
#End Region
#Region "Access"


    ''' <summary>
    ''' Füllt die Eigenschaften aus der DB, Access
    ''' </summary>
    ''' <param name="sFilter"></param>
    ''' <param name="sOrderBy"></param>
    ''' <returns>Boolean</returns>
    Private Function Fill_Access(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim sT As String = "Function Tab_BilderList.Fill_Access " & sFilter
        Dim bReturn As Boolean = False
        Try
            OK = False
            Items.Clear()

            ' Access uses square-bracket quoting. Otherwise it builds the same column list and
            ' clauses as the MySQL path.
            Dim SQL As String = "SELECT [ID], [BildGrp], [BildName], [BildNameUser], [Bild], [BildPfad], [BildType], [KzExtern], [Beschreibung], [Size], [KzSync]  FROM Bilder "
            If c_len(sFilter) Then SQL += " WHERE " & sFilter
            If Len(sOrderBy) Then SQL += " ORDER BY " & sOrderBy
            bReturn = Fill_Access_U(SQL)
            OK = bReturn
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Füllt die Eigenschaften aus der DB, Access
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <returns>Boolean</returns>
    Public Function Fill_Access_U(SQL As String) As Boolean
        Dim sT As String = "Function Tab_BilderList.Fill_Access_U "
        Dim bReturn As Boolean = False
        Try


            Dim dt As New DataTable
            Dim Conn As OleDbConnection = dbMaterial.getConnOleDB()
            ' A missing OleDb connection returns False with no rows added.
            If Not IsNothing(Conn) Then
                If DT_FromSQL_Access(Conn, dt, SQL, "Bilder", "Bilder") Then
                    For Each dr In dt.Rows
                        Dim Tab_B = New Tab_Bilder()
                        Tab_B.ID = c_int(dr("ID"))
                        Tab_B.BildGrp = c_str(dr("BildGrp"))
                        Tab_B.BildName = c_str(dr("BildName"))
                        Tab_B.BildNameUser = c_str(dr("BildNameUser"))
                        Tab_B.Bild = dr("Bild")
                        Tab_B.BildPfad = c_str(dr("BildPfad"))
                        Tab_B.BildType = c_str(dr("BildType"))
                        Tab_B.KzExtern = c_bool(dr("KzExtern"))
                        Tab_B.Beschreibung = c_str(dr("Beschreibung"))
                        Tab_B.Size = c_dbl(dr("Size"))
                        Tab_B.KzSync = c_bool(dr("KzSync"))
                        Items.Add(Tab_B)
                    Next
                    ' Set after the loop, so a conversion error mid-way leaves the earlier rows in
                    ' Items while the method returns False.
                    bReturn = True
                End If
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bReturn
    End Function
#End Region


End Class
