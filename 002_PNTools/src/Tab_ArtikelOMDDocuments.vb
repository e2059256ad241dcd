Imports MySql.Data.MySqlClient

''' <summary>
''' One document named in an article's OMD data (ArtikelOMDDocuments, SET database). DateiNr links the
''' document once it is imported into DokumentDateien.
''' </summary>
Public Class Tab_ArtikelOMDDocuments
    ''' <summary>
    ''' DBGrp is handed only to DB_Check_Init; every read and write below uses dbSet directly, so
    ''' changing DBGrp does not move them to another database.
    ''' </summary>
    Public Property DBGrp As String = "SET"
    Public Property TableName As String = "ArtikelOMDDocuments"
    ''' <summary>
    ''' Each ReadByFilter sets this True first and clears it only when a row loads, so it is True
    ''' after a failed or empty read and False before any read.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    ''' <summary>
    ''' This is the row key: Update finds the row by it and Insert sends it as given, so it must be
    ''' set before either call. It is cut to 36 characters, the length of a GUID in standard text
    ''' form.
    ''' </summary>
    Public Property GUID As String = ""
    Public Property IdentNr As String = ""
    Public Property url As String = ""
    Public Property urlThumbnail As String = ""
    Public Property type As String = ""
    Public Property substituteId As Boolean = False
    Public Property description As String = ""
    Public Property sortOrder As Integer = 0
    Public Property size As Integer = 0
    Public Property filename As String = ""
    ''' <summary>
    ''' With no initializer, this holds the default Date value until a row is read, and Save passes
    ''' it to CmdPars_AddDate as is.
    ''' </summary>
    Public Property OMDTime As Date
    Public Property DateiEndung As String = ""
    Public Property DateiNr As Integer = 0

    ''' <summary>
    ''' Description of the document type code from ArtikelOMD_Types ("" when none).
    ''' </summary>
    Public ReadOnly Property TypeBeschreibung As String
        Get
            ' The lookup runs again on every access, passing "DocumentType" and the current type,
            ' so it follows any later change to type.
            Return Tab_ArtikelOMD_Types.getBeschreibung("DocumentType", type)
        End Get
    End Property

    Public Sub New()
        DB_Check_Init(DBGrp)
    End Sub
    ''' <summary>
    ''' Loads the row with this GUID; check NoMatch afterwards, since errors reach only msgError.
    ''' </summary>
    Public Sub New(ByVal _GUID As String)
        Try
            DB_Check_Init(DBGrp)
            ReadByFilter("GUID = ?", "", _GUID)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both values must match. The order is empty, so when several rows match, the database decides
    ''' which one loads.
    ''' </summary>
    Public Sub New(ByVal _IdentNr As String, ByVal _url As String)
        Try
            DB_Check_Init(DBGrp)
            ReadByFilter("IdentNr = ? AND url = ?", "", _IdentNr, _url)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the first matching row. Each "?" in sFilter takes the next of vals as a parameter.
    ''' </summary>
    Public Function ReadByFilter(sFilter As String, sOrderBy As String, ParamArray vals() As Object) As Boolean
        Dim sFunc As String = "Function Tab_ArtikelOMDDocuments.ReadByFilter " & sFilter
        Try
            ' This is cleared below only when a row is read, so an exception or an empty result
            ' leaves NoMatch True and the function returns False.
            NoMatch = True
            Dim sql As String = "SELECT * FROM " & TableName
            If dbSet.IsMySQL Then
                ' A Nothing connection is allowed in Using; the IsNothing check then skips the
                ' query, and NoMatch stays True.
                Using conn As MySqlConnection = dbSet.getConnMySQL()
                    If Not IsNothing(conn) Then
                        ' Only the MySQL branch rewrites the filter, through Filter_MySQLPars; the
                        ' Access branch uses sFilter unchanged with its ? marks.
                        If Len(sFilter) Then sql &= " WHERE " & Filter_MySQLPars(sFilter, vals)
                        If Len(sOrderBy) Then sql &= " ORDER BY " & sOrderBy
                        Using cmd As New MySqlCommand(sql, conn)
                            ' Parameters are named by their index in vals, so the rewritten filter
                            ' must refer to them that way: "IdentNr = ? AND url = ?" with two
                            ' values needs @p0 and @p1.
                            For i = 0 To vals.Length - 1
                                cmd.Parameters.AddWithValue("@p" & i, vals(i))
                            Next
                            conn.Open()
                            Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                            ' This is If, not While, so only the first row is loaded and the rest
                            ' are never read.
                            If rdr.Read() Then
                                GUID = Col_Str(rdr, "GUID")
                                IdentNr = Col_Str(rdr, "IdentNr")
                                url = Col_Str(rdr, "url")
                                urlThumbnail = Col_Str(rdr, "urlThumbnail")
                                type = Col_Str(rdr, "type")
                                substituteId = Col_bool(rdr, "substituteId")
                                description = Col_Str(rdr, "description")
                                sortOrder = Col_int(rdr, "sortOrder")
                                size = Col_int(rdr, "size")
                                filename = Col_Str(rdr, "filename")
                                OMDTime = Col_date(rdr, "OMDTime")
                                DateiEndung = Col_Str(rdr, "DateiEndung")
                                DateiNr = Col_int(rdr, "DateiNr")
                                NoMatch = False
                            End If
                            conn.Close()
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbSet.getConnOleDB()
                    If Not IsNothing(conn) Then
                        If Len(sFilter) Then sql &= " WHERE " & sFilter
                        If Len(sOrderBy) Then sql &= " ORDER BY " & sOrderBy
                        Using cmd As New OleDb.OleDbCommand(sql, conn)
                            ' OleDb binds by position, so vals must follow the order of the ?
                            ' marks in sFilter; the name "?" given to each parameter plays no
                            ' part.
                            For Each v In vals
                                cmd.Parameters.AddWithValue("?", v)
                            Next
                            conn.Open()
                            Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                            If rdr.Read() Then
                                GUID = Col_Str(rdr, "GUID")
                                IdentNr = Col_Str(rdr, "IdentNr")
                                url = Col_Str(rdr, "url")
                                urlThumbnail = Col_Str(rdr, "urlThumbnail")
                                type = Col_Str(rdr, "type")
                                substituteId = Col_bool(rdr, "substituteId")
                                description = Col_Str(rdr, "description")
                                sortOrder = Col_int(rdr, "sortOrder")
                                size = Col_int(rdr, "size")
                                filename = Col_Str(rdr, "filename")
                                OMDTime = Col_date(rdr, "OMDTime")
                                DateiEndung = Col_Str(rdr, "DateiEndung")
                                DateiNr = Col_int(rdr, "DateiNr")
                                NoMatch = False
                            End If
                            conn.Close()
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

    ''' <summary>
    ''' The column list ends with GUID, matching the order in which Save adds parameters. The Access
    ''' statement depends on that order because its ? marks are bound by position.
    ''' </summary>
    Public Function Insert() As Boolean
        Return Save("INSERT INTO " & TableName & " (`IdentNr`, `url`, `urlThumbnail`, `type`, `substituteId`, `description`, `sortOrder`, `size`, `filename`, `OMDTime`, `DateiEndung`, `DateiNr`, `GUID`) " &
                    "VALUES (@IdentNr, @url, @urlThumbnail, @type, @substituteId, @description, @sortOrder, @size, @filename, @OMDTime, @DateiEndung, @DateiNr, @GUID)",
                    "INSERT INTO " & TableName & " ([IdentNr], [url], [urlThumbnail], [type], [substituteId], [description], [sortOrder], [size], [filename], [OMDTime], [DateiEndung], [DateiNr], [GUID]) " &
                    "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)")
    End Function

    ''' <summary>
    ''' GUID appears only in the WHERE clause, so Update cannot change a row's GUID. If no row has
    ''' this GUID, nothing changes and the call still returns True.
    ''' </summary>
    Public Function Update() As Boolean
        Return Save("UPDATE " & TableName & " SET `IdentNr`=@IdentNr, `url`=@url, `urlThumbnail`=@urlThumbnail, `type`=@type, `substituteId`=@substituteId, " &
                    "`description`=@description, `sortOrder`=@sortOrder, `size`=@size, `filename`=@filename, `OMDTime`=@OMDTime, `DateiEndung`=@DateiEndung, `DateiNr`=@DateiNr WHERE `GUID`=@GUID",
                    "UPDATE " & TableName & " SET [IdentNr]=?, [url]=?, [urlThumbnail]=?, [type]=?, [substituteId]=?, " &
                    "[description]=?, [sortOrder]=?, [size]=?, [filename]=?, [OMDTime]=?, [DateiEndung]=?, [DateiNr]=? WHERE [GUID]=?")
    End Function

    ''' <summary>
    ''' Insert and Update share the column order: all fields, GUID last.
    ''' </summary>
    Private Function Save(sqlMySQL As String, sqlAccess As String) As Boolean
        Dim sFunc As String = "Function Tab_ArtikelOMDDocuments.Save " & GUID
        Dim ret As Boolean = False
        Try
            ' Both branches add parameters in the same order; the MySQL branch binds by name, the
            ' Access branch by position.
            If dbSet.IsMySQL Then
                Using conn As MySqlConnection = dbSet.getConnMySQL()
                    If Not IsNothing(conn) Then
                        Using cmd As New MySqlCommand(sqlMySQL, conn)
                            ' The c_left limits cut values before they are sent: a 30-character
                            ' IdentNr is stored as its first 20 characters, and a later read
                            ' returns that shortened value.
                            cmd.Parameters.AddWithValue("@IdentNr", c_left(IdentNr, 20))
                            cmd.Parameters.AddWithValue("@url", c_left(url, 255))
                            cmd.Parameters.AddWithValue("@urlThumbnail", c_left(urlThumbnail, 255))
                            cmd.Parameters.AddWithValue("@type", c_left(type, 20))
                            cmd.Parameters.AddWithValue("@substituteId", substituteId)
                            cmd.Parameters.AddWithValue("@description", c_left(description, 255))
                            cmd.Parameters.AddWithValue("@sortOrder", sortOrder)
                            cmd.Parameters.AddWithValue("@size", size)
                            cmd.Parameters.AddWithValue("@filename", c_left(filename, 255))
                            CmdPars_AddDate(cmd, "OMDTime", OMDTime)
                            cmd.Parameters.AddWithValue("@DateiEndung", c_left(DateiEndung, 10))
                            cmd.Parameters.AddWithValue("@DateiNr", DateiNr)
                            cmd.Parameters.AddWithValue("@GUID", c_left(GUID, 36))
                            conn.Open()
                            ' The affected-row count is dropped, so ret becomes True whenever the
                            ' statement runs without an exception, even if it changed no row.
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbSet.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand(sqlAccess, conn)
                            cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(IdentNr, 20)
                            cmd.Parameters.Add("@url", OleDb.OleDbType.VarChar).Value = c_left(url, 255)
                            cmd.Parameters.Add("@urlThumbnail", OleDb.OleDbType.VarChar).Value = c_left(urlThumbnail, 255)
                            cmd.Parameters.Add("@type", OleDb.OleDbType.VarChar).Value = c_left(type, 20)
                            cmd.Parameters.Add("@substituteId", OleDb.OleDbType.Boolean).Value = substituteId
                            cmd.Parameters.Add("@description", OleDb.OleDbType.VarChar).Value = c_left(description, 255)
                            cmd.Parameters.Add("@sortOrder", OleDb.OleDbType.Integer).Value = sortOrder
                            cmd.Parameters.Add("@size", OleDb.OleDbType.Integer).Value = size
                            cmd.Parameters.Add("@filename", OleDb.OleDbType.VarChar).Value = c_left(filename, 255)
                            ' This call comes between filename and DateiEndung, where OMDTime sits
                            ' in both Access statements, so it must add exactly one parameter
                            ' here.
                            CmdPars_AddDate(cmd, "OMDTime", OMDTime)
                            cmd.Parameters.Add("@DateiEndung", OleDb.OleDbType.VarChar).Value = c_left(DateiEndung, 10)
                            cmd.Parameters.Add("@DateiNr", OleDb.OleDbType.Integer).Value = DateiNr
                            cmd.Parameters.Add("@GUID", OleDb.OleDbType.VarChar).Value = c_left(GUID, 36)
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            ' An exception is reported here and leaves ret False. A connection that comes back as
            ' Nothing also leaves False, but without any message.
            msgError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Removes all document rows of the article.
    ''' </summary>
    Public Function deleteByIdentNr(sIdentNr As String) As Boolean
        ' Delegates to Table_DeleteByIdentNr with dbSet and this table's name, so it removes every
        ' row of sIdentNr in ArtikelOMDDocuments.
        Return Table_DeleteByIdentNr(dbSet, TableName, sIdentNr)
    End Function
End Class
