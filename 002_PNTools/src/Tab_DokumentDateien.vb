Imports MySql.Data.MySqlClient

''' <summary>
''' Document file record (DokumentDateien, MATERIAL database). The files lie below
''' PathMDB\Dokumente\, DateiPfad holds the part below it.
''' </summary>
Public Class Tab_DokumentDateien
    Public Property DBGrp As String = "MATERIAL"
    Public Property TableName As String = "DokumentDateien"
    ''' <summary>
    ''' NoMatch is set True at the start of ReadByFilter and cleared only when a row was loaded;
    ''' Insert leaves it unchanged.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    ''' <summary>
    ''' ID is read from the table but never written, because Insert leaves it out of the column
    ''' list.
    ''' </summary>
    Public Property ID As Integer = 0
    Public Property DokGrp As String = ""
    Public Property IdentNr As String = ""
    Public Property DokIndex As String = ""
    Public Property DateiName As String = ""
    Public Property DateiPfad As String = ""
    Public Property DateiType As String = ""
    Public Property Bemerkung As String = ""
    Public Property Size As Double = 0
    Public Property Datum As Date

    Public Sub New()
        DB_Check_Init(DBGrp)
    End Sub

    ''' <summary>
    ''' Copies an article's document into the document folder and records it, as Tab_Bilder.Import
    ''' does for pictures. Returns the new ID, 0 when nothing was recorded.
    ''' </summary>
    Public Shared Function ImportArtikelDoc(sQFilename As String, sIndex As String, sIdentNr As String, sGrp As String, sBemerkung As String) As Integer
        Dim iR As Integer = 0
        Try
            ' The steps run in this order: choose the name, copy the file, insert the record, then
            ' read the record back for its ID. If the copy fails, nothing is recorded and 0 is
            ' returned.
            Dim qD = New Tab_DokumentDateien()
            ' A new GUID is the stored file name, so documents of the same name do not overwrite each other.
            qD.DateiName = modAf.GUID_Create()
            qD.DateiType = modAf.File_GetExt(sQFilename)
            ' Reading SubPath here also creates the base and year folders before the copy.
            ' Example: if File_GetExt returns pdf, DateiPfad is the year folder plus the GUID plus
            ' .pdf, and the target sZ is DokPath followed by that relative path.
            qD.DateiPfad = qD.SubPath & qD.DateiName & "." & qD.DateiType
            Dim sZ As String = qD.DokPath & qD.DateiPfad
            If modAf.File_Copy(sQFilename, sZ) Then
                qD.DokGrp = sGrp
                qD.IdentNr = sIdentNr
                qD.DokIndex = sIndex
                qD.Bemerkung = sBemerkung
                ' Size is measured on the copy at sZ, not on the source file.
                qD.Size = modAf.File_getSize_KB(sZ)
                qD.Datum = Date.Now
                ' The result of Insert is not checked; if the insert failed, the lookup below
                ' finds nothing to read back and iR stays 0.
                qD.Insert()

                ' The new ID is looked up through the unique file name.
                Dim sName As String = qD.DateiName
                ' A fresh object is used for the lookup, so the read fills ID from the stored row.
                qD = New Tab_DokumentDateien()
                If qD.ReadByFilter("DateiName = ?", "", sName) Then iR = qD.ID
            End If
        Catch ex As Exception
        End Try
        ' Any exception during the import leaves iR at 0.
        Return iR
    End Function

    ''' <summary>
    ''' Base folder of the documents, "" if the database path cannot be read.
    ''' </summary>
    Public ReadOnly Property DokPath As String
        Get
            Dim sR As String = ""
            Try
                ' PathMDB is joined without adding a separator, so it must end with one for
                ' Dokumente\ to lie inside it.
                sR = dbMaterial.PathMDB & "Dokumente\"
            Catch ex As Exception
            End Try
            Return sR
        End Get
    End Property

    ''' <summary>
    ''' Year folder below DokPath, e.g. Dok2024\; the folders are created.
    ''' </summary>
    Public ReadOnly Property SubPath As String
        Get
            Dim sR As String = ""
            Try
                ' Format with yyyy gives the four-digit year of today, so files imported in
                ' different years land in different folders.
                Dim sSub As String = "Dok" & Format(DateTime.Today, "yyyy") & "\"
                ' Both folder levels are created on every read of this property. If anything here
                ' throws, sR stays "" and ImportArtikelDoc places the file directly in DokPath,
                ' with DateiPfad holding only the file name.
                modAf.Path_Create(DokPath)
                modAf.Path_Create(DokPath & sSub)
                sR = sSub
            Catch ex As Exception
            End Try
            Return sR
        End Get
    End Property

    ''' <summary>
    ''' Loads the first matching row. Each "?" in sFilter takes the next of vals as a parameter.
    ''' </summary>
    Public Function ReadByFilter(sFilter As String, sOrderBy As String, ParamArray vals() As Object) As Boolean
        Dim sFunc As String = "Function Tab_DokumentDateien.ReadByFilter " & sFilter
        Try
            NoMatch = True
            ' The WHERE and ORDER BY clauses are added only once a connection was returned;
            ' without a connection, nothing runs and NoMatch stays True.
            Dim sql As String = "SELECT * FROM " & TableName
            If dbMaterial.IsMySQL Then
                Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                    If Not IsNothing(conn) Then
                        ' The filter text goes to Filter_MySQLPars as given. Parameters are named
                        ' @p0, @p1 and so on in the order of vals, so the resulting filter has to
                        ' use those names.
                        If Len(sFilter) Then sql &= " WHERE " & Filter_MySQLPars(sFilter, vals)
                        If Len(sOrderBy) Then sql &= " ORDER BY " & sOrderBy
                        Using cmd As New MySqlCommand(sql, conn)
                            For i = 0 To vals.Length - 1
                                cmd.Parameters.AddWithValue("@p" & i, vals(i))
                            Next
                            ' There is no inner handler here: an error while opening or reading
                            ' goes to the outer Catch, and the Using blocks still dispose the
                            ' command and the connection.
                            conn.Open()
                            Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                            ' Only the first row is loaded, so sOrderBy decides which row is taken
                            ' when several match. Example: ReadByFilter("DateiName = ?", "",
                            ' sName), as used by ImportArtikelDoc, loads the row recorded under
                            ' that file name.
                            If rdr.Read() Then
                                ID = Col_int(rdr, "ID")
                                DokGrp = Col_Str(rdr, "DokGrp")
                                IdentNr = Col_Str(rdr, "IdentNr")
                                DokIndex = Col_Str(rdr, "DokIndex")
                                DateiName = Col_Str(rdr, "DateiName")
                                DateiPfad = Col_Str(rdr, "DateiPfad")
                                DateiType = Col_Str(rdr, "DateiType")
                                Bemerkung = Col_Str(rdr, "Bemerkung")
                                Size = Col_dbl(rdr, "Size")
                                Datum = Col_date(rdr, "Datum")
                                NoMatch = False
                            End If
                            conn.Close()
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                    If Not IsNothing(conn) Then
                        ' OleDb binds the question marks by position, so vals must follow their
                        ' order in sFilter.
                        If Len(sFilter) Then sql &= " WHERE " & sFilter
                        If Len(sOrderBy) Then sql &= " ORDER BY " & sOrderBy
                        Using cmd As New OleDb.OleDbCommand(sql, conn)
                            For Each v In vals
                                cmd.Parameters.AddWithValue("?", v)
                            Next
                            conn.Open()
                            Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                            If rdr.Read() Then
                                ID = Col_int(rdr, "ID")
                                DokGrp = Col_Str(rdr, "DokGrp")
                                IdentNr = Col_Str(rdr, "IdentNr")
                                DokIndex = Col_Str(rdr, "DokIndex")
                                DateiName = Col_Str(rdr, "DateiName")
                                DateiPfad = Col_Str(rdr, "DateiPfad")
                                DateiType = Col_Str(rdr, "DateiType")
                                Bemerkung = Col_Str(rdr, "Bemerkung")
                                Size = Col_dbl(rdr, "Size")
                                Datum = Col_date(rdr, "Datum")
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

    Public Function Insert() As Boolean
        Dim sFunc As String = "Function Tab_DokumentDateien.Insert "
        Dim ret As Boolean = False
        Try
            If dbMaterial.IsMySQL Then
                Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                    If Not IsNothing(conn) Then
                        ' ID is not in the column list, so the stored ID does not come from this
                        ' object; ImportArtikelDoc reads it back through the file name.
                        Dim sql = "INSERT INTO " & TableName & " (`DokGrp`, `IdentNr`, `DokIndex`, `DateiName`, `DateiPfad`, `DateiType`, `Bemerkung`, `Size`, `Datum`) " &
                                  "VALUES (@DokGrp, @IdentNr, @DokIndex, @DateiName, @DateiPfad, @DateiType, @Bemerkung, @Size, @Datum)"
                        Using cmd As New MySqlCommand(sql, conn)
                            ' MySQL binds these by name. Text values pass through c_left with a
                            ' length per column, such as 40 for DateiName and 250 for DateiPfad;
                            ' Bemerkung is passed without it.
                            cmd.Parameters.AddWithValue("@DokGrp", c_left(DokGrp, 40))
                            cmd.Parameters.AddWithValue("@IdentNr", c_left(IdentNr, 20))
                            cmd.Parameters.AddWithValue("@DokIndex", c_left(DokIndex, 255))
                            cmd.Parameters.AddWithValue("@DateiName", c_left(DateiName, 40))
                            cmd.Parameters.AddWithValue("@DateiPfad", c_left(DateiPfad, 250))
                            cmd.Parameters.AddWithValue("@DateiType", c_left(DateiType, 10))
                            cmd.Parameters.AddWithValue("@Bemerkung", Bemerkung)
                            cmd.Parameters.AddWithValue("@Size", Size)
                            CmdPars_AddDate(cmd, "Datum", Datum)
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ' ret becomes True only once ExecuteNonQuery has returned. An error
                            ' before that point skips the Close call and is reported by the outer
                            ' Catch, and the Using block disposes the connection.
                            ret = True
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Dim sql = "INSERT INTO " & TableName & " ([DokGrp], [IdentNr], [DokIndex], [DateiName], [DateiPfad], [DateiType], [Bemerkung], [Size], [Datum]) " &
                                  "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"
                        Using cmd As New OleDb.OleDbCommand(sql, conn)
                            ' OleDb binds by the order of the Add calls, so these follow the nine
                            ' columns of the INSERT list, with Datum last through CmdPars_AddDate.
                            cmd.Parameters.Add("@DokGrp", OleDb.OleDbType.VarChar).Value = c_left(DokGrp, 40)
                            cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(IdentNr, 20)
                            cmd.Parameters.Add("@DokIndex", OleDb.OleDbType.VarChar).Value = c_left(DokIndex, 255)
                            cmd.Parameters.Add("@DateiName", OleDb.OleDbType.VarChar).Value = c_left(DateiName, 40)
                            cmd.Parameters.Add("@DateiPfad", OleDb.OleDbType.VarChar).Value = c_left(DateiPfad, 250)
                            cmd.Parameters.Add("@DateiType", OleDb.OleDbType.VarChar).Value = c_left(DateiType, 10)
                            cmd.Parameters.Add("@Bemerkung", OleDb.OleDbType.LongVarChar).Value = Bemerkung
                            cmd.Parameters.Add("@Size", OleDb.OleDbType.Double).Value = Size
                            CmdPars_AddDate(cmd, "Datum", Datum)
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Errors from connecting, adding parameters or executing all end here with ret False.
            msgError(ex)
        End Try
        Return ret
    End Function
End Class
