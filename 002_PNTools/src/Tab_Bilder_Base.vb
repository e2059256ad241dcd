Imports MySql.Data.MySqlClient

''' <summary>
''' Abstract base that holds one row of the table named by TableName as properties. Read or
''' ReadByFilter fills the properties from the database. Insert and Update write them back. Each
''' public call checks dbMaterial.IsMySQL and then runs either an OleDb (Access) version or a MySQL
''' version of the same statement.
''' </summary>
Public MustInherit Class Tab_Bilder_Base
    ''' <summary>
    ''' Passed to DB_Check_Init by both constructors; property initializers run before the
    ''' constructor body, so the value is already set when that call happens.
    ''' </summary>
    Public Property DBGrp As String = "MATERIAL"
    ''' <summary>
    ''' Concatenated unquoted into every SELECT, INSERT, UPDATE and DELETE statement below, so a
    ''' derived class that changes it redirects all of them.
    ''' </summary>
    Public Property TableName As String = "Bilder"
    ''' <summary>
    ''' Set to True at the start of each read and back to False only when a row is copied, so Read
    ''' and ReadByFilter return Not NoMatch as their found flag.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    Public Property ID As Integer = 0
    Public Property BildGrp As String = ""
    Public Property BildName As String = ""
    Public Property BildNameUser As String = ""
    ''' <summary>
    ''' Receives the raw reader value with no Col_ conversion, so it may hold DBNull, and it is
    ''' bound unchanged into the Bild parameter on insert and update.
    ''' </summary>
    Public Property Bild As Object
    Public Property BildPfad As String = ""
    Public Property BildType As String = ""
    Public Property KzExtern As Boolean = False
    Public Property Beschreibung As String = ""
    Public Property Size As Double = 0
    Public Property KzSync As Boolean = False

    Sub New()
        DB_Check_Init(DBGrp)
    End Sub
    ''' <summary>
    ''' Sets ID first and then loads that row; any exception goes to msgError and is not rethrown,
    ''' so callers learn whether the row exists only from NoMatch.
    ''' </summary>
    Sub New(ByVal _ID As Integer)
        Dim sFunc As String = "Sub Tab_Bilder.new " & _ID
        Try
            DB_Check_Init(DBGrp)
            ID = _ID
            Read(ID)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds an equality filter from the number, for example _ID = 17 gives "ID = 17", and
    ''' delegates to ReadByFilter; the result comes from NoMatch, not from the inner call's return
    ''' value.
    ''' </summary>
    Public Function Read(_ID As Integer) As Boolean
        Dim sFunc As String = "Function Tab_Bilder.Read " & _ID
        Try
            ID = _ID
            Dim sFilter = "ID = " & ID & ""
            ReadByFilter(sFilter)
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function
    ''' <summary>
    ''' sFilter and sOrderBy are raw SQL fragments placed after WHERE and ORDER BY; the branch
    ''' follows dbMaterial.IsMySQL, and only the first returned row is kept.
    ''' </summary>
    Public Function ReadByFilter(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim sFunc As String = "Function Tab_Bilder.ReadByFilter " & sFilter
        Try
            If dbMaterial.IsMySQL Then
                ReadByFilterMySQL(sFilter, sOrderBy)
            Else
                ReadByFilterAccess(sFilter, sOrderBy)
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function
    ''' <summary>
    ''' OleDb variant of the read; it shares its filter handling and its column-to-property mapping
    ''' with ReadByFilterMySQL, so a new column has to be added in both.
    ''' </summary>
    Private Function ReadByFilterAccess(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim sFunc As String = "Function Tab_Bilder.ReadByFilterAccess " & sFilter
        Try
            ' Marked as no match before connecting, so a missing connection, a failed query or an
            ' empty result all leave NoMatch True and the properties unchanged from any earlier
            ' read.
            NoMatch = True
            Dim sql As String
            Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                If Not IsNothing(conn) Then
                    sql = "SELECT * FROM " & TableName
                    ' Len returns a length that VB converts to Boolean, so any non-empty filter is
                    ' appended; an empty filter selects the whole table, and the first row
                    ' returned is loaded.
                    If Len(sFilter) Then
                        ' Every asterisk in the filter becomes a percent sign, including any
                        ' inside quoted literals, so "BildName LIKE 'abc*'" is sent as "BildName
                        ' LIKE 'abc%'".
                        sFilter = Replace(sFilter, "*", "%")
                        sql &= " WHERE " & sFilter
                    End If
                    ' Because the loop below stops after one row, the ORDER BY text decides which
                    ' row is loaded when the filter matches several.
                    If Len(sOrderBy) Then
                        sql &= " ORDER BY " & sOrderBy
                    End If
                    Using cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sql, conn)
                        Try

                            conn.Open()
                            Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                            ' Copies only the first row and then leaves via Exit While; the loop
                            ' only serves to test whether any row exists.
                            While rdr.Read()
                                ID = Col_int(rdr, "ID")
                                BildGrp = Col_Str(rdr, "BildGrp", 0)
                                BildName = Col_Str(rdr, "BildName", 0)
                                BildNameUser = Col_Str(rdr, "BildNameUser", 0)
                                Bild = rdr("Bild")
                                BildPfad = Col_Str(rdr, "BildPfad", 0)
                                BildType = Col_Str(rdr, "BildType", 0)
                                KzExtern = Col_bool(rdr, "KzExtern")
                                Beschreibung = Col_Str(rdr, "Beschreibung", 0)
                                Size = Col_dbl(rdr, "Size")
                                KzSync = Col_bool(rdr, "KzSync")
                                NoMatch = False
                                Exit While
                            End While
                            ' Reached only on success; when an exception occurs, the enclosing
                            ' Using still disposes the connection after msgError runs.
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

    ''' <summary>
    ''' MySQL variant of the read, step for step the same as ReadByFilterAccess, including the
    ''' asterisk replacement and the first-row-only copy.
    ''' </summary>
    Private Function ReadByFilterMySQL(sFilter As String, Optional sOrderBy As String = "") As Boolean
        Dim sFunc As String = "Function Tab_Bilder.Read " & _ID
        Try
            NoMatch = True
            Dim sql As String
            Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                If Not IsNothing(conn) Then
                    sql = "SELECT * FROM " & TableName
                    If Len(sFilter) Then
                        ' The wildcard is replaced here as well, so callers can use the same
                        ' asterisk filters on both back ends.
                        sFilter = Replace(sFilter, "*", "%")
                        sql &= " WHERE " & sFilter
                    End If
                    If Len(sOrderBy) Then
                        sql &= " ORDER BY " & sOrderBy
                    End If
                    Using cmd As New MySqlCommand(sql, conn)
                        Try

                            conn.Open()
                            Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                            ' As in the Access variant, any further matching rows are ignored once
                            ' the first one has been copied.
                            While rdr.Read()
                                ID = Col_int(rdr, "ID")
                                BildGrp = Col_Str(rdr, "BildGrp", 0)
                                BildName = Col_Str(rdr, "BildName", 0)
                                BildNameUser = Col_Str(rdr, "BildNameUser", 0)
                                Bild = rdr("Bild")
                                BildPfad = Col_Str(rdr, "BildPfad", 0)
                                BildType = Col_Str(rdr, "BildType", 0)
                                KzExtern = Col_bool(rdr, "KzExtern")
                                Beschreibung = Col_Str(rdr, "Beschreibung", 0)
                                Size = Col_dbl(rdr, "Size")
                                KzSync = Col_bool(rdr, "KzSync")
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


    ''' <summary>
    ''' Returns True only when the back-end insert ran without an exception. The new row's database
    ''' ID is not read back, so the ID property keeps whatever value it had before.
    ''' </summary>
    Public Function Insert() As Boolean
        Dim sFunc As String = "Function Tab_Bilder.Insert "
        Dim ret As Boolean = False
        Try
            If dbMaterial.IsMySQL Then
                ret = InsertMySQL()
            Else
                ret = InsertAccess()
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database supplies it for the new row.
    ''' </summary>
    Private Function InsertAccess() As Boolean
        Dim sFunc As String = "Function Tab_Bilder.InsertAccess "
        Dim ret As Boolean = False
        Try
            Dim sql As String
            Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                If Not IsNothing(conn) Then
                    ' OleDb binds ? placeholders by position and ignores parameter names, so the
                    ' Parameters.Add calls must stay in the same order as this column list.
                    sql = "INSERT INTO " & TableName &
                        " ([BildGrp], [BildName], [BildNameUser], [Bild], [BildPfad], [BildType], [KzExtern], [Beschreibung], [Size], [KzSync]) " &
                        "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    Using cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sql, conn)
                        ' c_left is called with the lengths 40, 40, 50, 250 and 10 for the short
                        ' text columns; Beschreibung goes in as LongVarChar and Bild as
                        ' LongVarBinary, without c_left.
                        cmd.Parameters.Add("@BildGrp",      OleDb.OleDbType.VarChar).Value = c_left(BildGrp, 40)
                        cmd.Parameters.Add("@BildName",     OleDb.OleDbType.VarChar).Value = c_left(BildName, 40)
                        cmd.Parameters.Add("@BildNameUser", OleDb.OleDbType.VarChar).Value = c_left(BildNameUser, 50)
                        cmd.Parameters.Add("@Bild",         OleDb.OleDbType.LongVarBinary).Value = Bild
                        cmd.Parameters.Add("@BildPfad", OleDb.OleDbType.VarChar).Value = c_left(BildPfad, 250)
                        cmd.Parameters.Add("@BildType", OleDb.OleDbType.VarChar).Value = c_left(BildType, 10)
                        cmd.Parameters.Add("@KzExtern", OleDb.OleDbType.Boolean).Value = KzExtern
                        cmd.Parameters.Add("@Beschreibung", OleDb.OleDbType.LongVarChar).Value = Beschreibung
                        cmd.Parameters.Add("@Size", OleDb.OleDbType.Double).Value = Size
                        cmd.Parameters.Add("@KzSync", OleDb.OleDbType.Boolean).Value = KzSync
                        Try
                            conn.Open()
                            ' ExecuteScalar runs the insert and its return value is discarded;
                            ' success is judged only by the absence of an exception.
                            cmd.ExecuteScalar()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            ' Closes an open connection before reporting, so the error display
                            ' does not run while the connection is still open.
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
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

    ''' <summary>
    ''' MySQL variant of the insert; the parameters are named, so their order does not have to match
    ''' the column list, but each name must match a placeholder exactly.
    ''' </summary>
    Private Function InsertMySQL() As Boolean
        Dim sFunc As String = "Function Tab_Bilder.InsertMySQL "
        Dim ret As Boolean = False
        Try
            Dim sql As String
            Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                If Not IsNothing(conn) Then
                    sql = "INSERT INTO " & TableName &
                        " (`BildGrp`, `BildName`, `BildNameUser`, `Bild`, `BildPfad`, `BildType`, `KzExtern`, `Beschreibung`, `Size`, `KzSync`) " &
                        "VALUES (@BildGrp, @BildName, @BildNameUser, @Bild, @BildPfad, @BildType, @KzExtern, @Beschreibung, @Size, @KzSync)"
                    Using cmd As New MySqlCommand(sql, conn)
                        ' AddWithValue takes the parameter type from the runtime value, so Bild is
                        ' bound according to what it currently holds, for example a byte array or
                        ' DBNull.
                        cmd.Parameters.AddWithValue("@BildGrp",      c_left(BildGrp, 40))
                        cmd.Parameters.AddWithValue("@BildName",     c_left(BildName, 40))
                        cmd.Parameters.AddWithValue("@BildNameUser", c_left(BildNameUser, 50))
                        cmd.Parameters.AddWithValue("@Bild", Bild)
                        cmd.Parameters.AddWithValue("@BildPfad", c_left(BildPfad, 250))
                        cmd.Parameters.AddWithValue("@BildType", c_left(BildType, 10))
                        cmd.Parameters.AddWithValue("@KzExtern", KzExtern)
                        cmd.Parameters.AddWithValue("@Beschreibung", Beschreibung)
                        cmd.Parameters.AddWithValue("@Size", Size)
                        cmd.Parameters.AddWithValue("@KzSync", KzSync)
                        Try
                            conn.Open()
                            cmd.ExecuteScalar()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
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

    ''' <summary>
    ''' Writes all ten data columns to the row whose ID equals the ID property; it returns True when
    ''' no exception occurred, even if no row has that ID.
    ''' </summary>
    Public Function Update() As Boolean
        Dim sFunc As String = "Function Tab_Bilder.Update "
        Dim ret As Boolean = False
        Try
            If dbMaterial.IsMySQL Then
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
    ''' The ID parameter is added last because positional binding has to follow the order of the ?
    ''' marks, and the WHERE [ID] = ? placeholder comes after the ten SET placeholders.
    ''' </summary>
    Public Function UpdateAccess() As Boolean
        Dim sFunc As String = "Function Tab_Bilder.Update "
        Dim ret As Boolean = False
        Try
            Dim sql As String
            Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                If Not IsNothing(conn) Then
                    sql = "UPDATE " & TableName &
                        " SET  [BildGrp] = ?, [BildName] = ?, [BildNameUser] = ?, [Bild] = ?, [BildPfad] = ?, [BildType] = ?, [KzExtern] = ?, [Beschreibung] = ?, [Size] = ?, [KzSync] = ? " &
                        " WHERE [ID] = ?"
                    Using cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sql, conn)
                        cmd.Parameters.Add("@BildGrp",      OleDb.OleDbType.VarChar).Value = c_left(BildGrp, 40)
                        cmd.Parameters.Add("@BildName",     OleDb.OleDbType.VarChar).Value = c_left(BildName, 40)
                        cmd.Parameters.Add("@BildNameUser", OleDb.OleDbType.VarChar).Value = c_left(BildNameUser, 50)
                        cmd.Parameters.Add("@Bild",         OleDb.OleDbType.LongVarBinary).Value = Bild
                        cmd.Parameters.Add("@BildPfad", OleDb.OleDbType.VarChar).Value = c_left(BildPfad, 250)
                        cmd.Parameters.Add("@BildType", OleDb.OleDbType.VarChar).Value = c_left(BildType, 10)
                        cmd.Parameters.Add("@KzExtern", OleDb.OleDbType.Boolean).Value = KzExtern
                        cmd.Parameters.Add("@Beschreibung", OleDb.OleDbType.LongVarChar).Value = Beschreibung
                        cmd.Parameters.Add("@Size", OleDb.OleDbType.Double).Value = Size
                        cmd.Parameters.Add("@KzSync", OleDb.OleDbType.Boolean).Value = KzSync
                        ' If ID is still 0, for example on an object that was never read, the
                        ' statement runs against ID 0 and the call still reports success when no
                        ' exception occurs.
                        cmd.Parameters.Add("@ID", OleDb.OleDbType.Integer).Value = ID
                        Try
                            conn.Open()
                            cmd.ExecuteScalar()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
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
        Dim sFunc As String = "Function Tab_Bilder.Update "
        Dim ret As Boolean = False
        Try
            Dim sql As String
            Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                If Not IsNothing(conn) Then
                    sql = "UPDATE " & TableName &
                        " SET  `BildGrp`=@BildGrp, `BildName`=@BildName, `BildNameUser`=@BildNameUser, `Bild`=@Bild, `BildPfad`=@BildPfad, " &
                        "`BildType`=@BildType, `KzExtern`=@KzExtern, `Beschreibung`=@Beschreibung, `Size`=@Size, `KzSync`=@KzSync " &
                        " WHERE ID = @ID"
                    Using cmd As New MySqlCommand(sql, conn)
                        cmd.Parameters.AddWithValue("@BildGrp",      c_left(BildGrp, 40))
                        cmd.Parameters.AddWithValue("@BildName",     c_left(BildName, 40))
                        cmd.Parameters.AddWithValue("@BildNameUser", c_left(BildNameUser, 50))
                        cmd.Parameters.AddWithValue("@Bild", Bild)
                        cmd.Parameters.AddWithValue("@BildPfad", c_left(BildPfad, 250))
                        cmd.Parameters.AddWithValue("@BildType", c_left(BildType, 10))
                        cmd.Parameters.AddWithValue("@KzExtern", KzExtern)
                        cmd.Parameters.AddWithValue("@Beschreibung", Beschreibung)
                        cmd.Parameters.AddWithValue("@Size", Size)
                        cmd.Parameters.AddWithValue("@KzSync", KzSync)
                        cmd.Parameters.AddWithValue("@ID", ID)
                        Try
                            conn.Open()
                            cmd.ExecuteScalar()
                            conn.Close()
                            ' The number of affected rows is never checked, so True here means
                            ' only that the statement executed.
                            ret = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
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

    ''' <summary>
    ''' sFilter is appended after " where " without the asterisk-to-percent replacement done by the
    ''' reads; an empty filter produces a statement ending in "where", which raises an error that is
    ''' caught and reported and makes the call return False.
    ''' </summary>
    Public Function DeleteByFilter(sFilter As String) As Boolean
        Dim sFunc As String = "Function Tab_Bilder.DeleteByFilter "
        Dim ret As Boolean = False
        Try
            If dbMaterial.IsMySQL Then
                ret = DeleteByFilterMySQL(sFilter)
            Else
                ret = DeleteByFilterAccess(sFilter)
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' OleDb delete; it runs the raw filter as-is and reports True when no exception occurred,
    ''' whether or not any rows were removed.
    ''' </summary>
    Private Function DeleteByFilterAccess(sFilter As String) As Boolean
        Dim sFunc As String = "Function Tab_Bilder.DeleteByFilterMySQL "
        Dim ret As Boolean = False
        Try
            Dim sql As String
            Using conn As OleDb.OleDbConnection = dbMaterial.getConnOleDB()
                If Not IsNothing(conn) Then
                    ' Unlike the read path, an empty filter is not skipped here, so the WHERE
                    ' keyword is always present.
                    sql = "Delete from " & TableName & " where " & sFilter
                    Using cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sql, conn)
                        Try
                            conn.Open()
                            cmd.ExecuteScalar()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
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
    ''' <summary>
    ''' MySQL delete; apart from the connection and command types it behaves the same as
    ''' DeleteByFilterAccess.
    ''' </summary>
    Private Function DeleteByFilterMySQL(sFilter As String) As Boolean
        Dim sFunc As String = "Function Tab_Bilder.DeleteByFilterAccess "
        Dim ret As Boolean = False
        Try
            Dim sql As String
            Using conn As MySqlConnection = dbMaterial.getConnMySQL()
                If Not IsNothing(conn) Then
                    sql = "Delete  from " & TableName & " where " & sFilter
                    Using cmd As New MySqlCommand(sql, conn)
                        Try
                            conn.Open()
                            cmd.ExecuteScalar()
                            conn.Close()
                            ret = True
                        Catch ex As Exception
                            ' Closes the connection before the error display, as the insert and
                            ' update paths do.
                            If conn.State <> ConnectionState.Closed Then
                                conn.Close()
                            End If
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
