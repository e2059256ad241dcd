' Holds one ArtikelBilder row (ID, IdentNr, BildID, BildSize) and reads, inserts, updates or
' deletes it in the MATERIAL database. ReadByFilter, Insert, Update and DeleteByFilter check
' dbMaterial.IsMySQL and call a MySQL or Access variant. Each variant takes its own connection
' from dbMaterial, opens it, runs one command and disposes it. Reads copy the first matching row
' into the properties and set NoMatch. Insert and Update write the current property values, with
' Update keyed by ID. Exceptions are caught and passed to msgError, so callers see only a False
' result.
Imports System.Data.OleDb

Public MustInherit Class Tab_ArtikelBilder_Base

    ''' <summary>
    ''' Passed to DB_Check_Init by both constructors; initialisers run before the constructor body,
    ''' so it is "MATERIAL" there.
    ''' </summary>
    Public Property DBGrp As String = "MATERIAL"
    ''' <summary>
    ''' Names the table in every SQL statement this class builds.
    ''' </summary>
    Public Property TableName As String = "ArtikelBilder"

    ''' <summary>
    ''' True after a read that found no row or failed; each read sets it to True first and sets it
    ''' back to False only once a row was copied.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    ''' <summary>
    ''' Key used by Update and by Read; Insert neither writes it to the table nor changes it
    ''' afterwards.
    ''' </summary>
    Public Property ID As Int32 = 0
    Public Property IdentNr As String = ""
    Public Property BildID As Int32 = 0
    Public Property BildSize As Double = 0

    ''' <summary>
    ''' Only prepares the database group; all properties keep their defaults until a read or an
    ''' assignment.
    ''' </summary>
    Public Sub New()
        Call DB_Check_Init(DBGrp)
    End Sub


    ''' <summary>
    ''' Sets ID and loads that row at once. Check NoMatch afterwards, because a missing row or an
    ''' error is not thrown.
    ''' </summary>
    Public Sub New(ByVal _ID As Int32)

        Dim sFN As String = "Sub Tab_ArtikelBilder.new " & _ID

        Try
            Call DB_Check_Init(DBGrp)
            ID = _ID
            Call Read(ID)
        Catch ex As Exception
            msgError(ex)
        End Try


    End Sub
    ''' <summary>
    ''' Builds a numeric filter, e.g. _ID 42 gives "ID = 42", and returns Not NoMatch. ID is set
    ''' before the read, so on no match ID holds _ID while the other properties keep their previous
    ''' values.
    ''' </summary>
    Public Function Read(ByVal _ID As Int32) As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.Read " & _ID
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
    ''' Returns from NoMatch rather than from the variant's result, so if the dispatch throws before
    ''' a variant runs, the answer reflects the previous read.
    ''' </summary>
    Public Function ReadByFilter(ByVal sFilter As String, Optional ByVal sOrderBy As String = "") As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.ReadByFilter " & sFilter
        Try

            If dbMaterial.IsMySQL = True Then
                ReadByFilterMySQL(sFilter, sOrderBy)
            Else
                ReadByFilterAccess(sFilter, sOrderBy)
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function


    Private Function ReadByFilterAccess(ByVal sFilter As String, Optional ByVal sOrderBy As String = "") As Boolean

        Dim sFN As String = "Function Tab_ArtikelBilder.ReadByFilterAccess " & sFilter

        Try
            ' Set first so that every early exit (no connection, failed open, empty result,
            ' exception) reports no match.
            NoMatch = True

            Dim conn = dbMaterial.getConnOleDB()
            If IsNothing(conn) = False Then
                ' Disposes the connection from getConnOleDB when the block ends, so it serves this
                ' one read.
                Using conn
                    Dim cmdStr As String = "SELECT * FROM " & TableName
                    If Len(sFilter) <> 0 Then
                        ' Turns every * into %, e.g. "IdentNr LIKE 'AB*'" becomes "IdentNr LIKE
                        ' 'AB%'"; a * anywhere else in the filter is changed too.
                        sFilter = Replace(sFilter, "*", "%")
                        cmdStr = cmdStr & " WHERE " & sFilter
                    End If
                    If Len(sOrderBy) <> 0 Then
                        cmdStr = cmdStr & " ORDER BY " & sOrderBy
                    End If

                    Using cmd As New OleDbCommand(cmdStr, conn)
                        Try
                            Call conn.Open()
                            Dim sqlReader As OleDbDataReader = cmd.ExecuteReader()
                            ' Only the first row is copied, so with several matches sOrderBy
                            ' decides which one wins. With no row the body never runs and the
                            ' properties keep their old values.
                            While sqlReader.Read()
                                ID = Col_int(sqlReader, "ID")
                                IdentNr = Col_Str(sqlReader, "IdentNr", 0)
                                BildID = Col_int(sqlReader, "BildID")
                                BildSize = Col_dbl(sqlReader, "BildSize")
                                NoMatch = False : Exit While
                            End While
                            Call conn.Close()
                        Catch ex As Exception
                            ' An error from Open or the reader lands here and leaves NoMatch at
                            ' True unless a row was already copied.
                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function
    ''' <summary>
    ''' Same steps as ReadByFilterAccess, including the * to % replacement and first-row rule, but
    ''' with a MySqlCommand on the connection from getConnMySQL.
    ''' </summary>
    Private Function ReadByFilterMySQL(ByVal sFilter As String, Optional ByVal sOrderBy As String = "") As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.Read " & _ID
        Try
            NoMatch = True

            Dim conn = dbMaterial.getConnMySQL()
            If IsNothing(conn) = False Then
                Using conn
                    Dim cmdStr As String = "SELECT * FROM " & TableName
                    If Len(sFilter) <> 0 Then
                        sFilter = Replace(sFilter, "*", "%")
                        cmdStr = cmdStr & " WHERE " & sFilter
                    End If
                    If Len(sOrderBy) <> 0 Then
                        cmdStr = cmdStr & " ORDER BY " & sOrderBy
                    End If

                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(cmdStr, conn)
                        Try
                            Call conn.Open()
                            Dim sqlReader As MySql.Data.MySqlClient.MySqlDataReader = cmd.ExecuteReader()
                            While sqlReader.Read()
                                ID = Col_int(sqlReader, "ID")
                                IdentNr = Col_Str(sqlReader, "IdentNr", 0)
                                BildID = Col_int(sqlReader, "BildID")
                                BildSize = Col_dbl(sqlReader, "BildSize")
                                NoMatch = False : Exit While
                            End While
                            Call conn.Close()
                        Catch ex As Exception
                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

    ''' <summary>
    ''' Returns the variant's result, which is False when the connection is missing, the statement
    ''' fails or the dispatch itself throws.
    ''' </summary>
    Public Function Insert() As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.Insert "
        Insert = False
        Try
            If dbMaterial.IsMySQL = True Then
                Insert = InsertMySQL()
            Else
                Insert = InsertAccess()
            End If

        Catch ex As Exception
            msgError(ex)
        End Try

    End Function
    Private Function InsertAccess() As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.InsertAccess "
        InsertAccess = False
        Try
            Dim conn = dbMaterial.getConnOleDB()
            If IsNothing(conn) = False Then
                Using conn
                    ' ID is not in the column list, and the object's ID is left unchanged after
                    ' the insert.
                    Dim cmdStr As String = "INSERT INTO " & TableName & " ([IdentNr], [BildID], [BildSize]) VALUES (?, ?, ?)"

                    Using cmd As New OleDbCommand(cmdStr, conn)
                        ' OleDb binds ? placeholders by position, not by the @ names, so these Add
                        ' calls must stay in the column order of cmdStr. IdentNr goes through
                        ' c_left(IdentNr, 20).
                        cmd.Parameters.Add("@IdentNr", OleDbType.VarChar).Value = c_left(IdentNr, 20)
                        cmd.Parameters.Add("@BildID", OleDbType.Integer).Value = BildID
                        cmd.Parameters.Add("@BildSize", OleDbType.Double).Value = BildSize

                        Try
                            Call conn.Open()
                            ' The scalar result is discarded; the call only runs the statement.
                            cmd.ExecuteScalar()
                            Call conn.Close()
                            ' Set only after both the execute and the Close succeed.
                            InsertAccess = True
                        Catch ex As Exception
                            ' Closes the connection if it was opened before the failure, then
                            ' reports the error.
                            If conn.State <> ConnectionState.Closed Then
                                Call conn.Close()
                            End If

                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try

    End Function

    Private Function InsertMySQL() As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.InsertMySQL "

        Dim bRück As Boolean = False

        Try
            Dim conn = dbMaterial.getConnMySQL()
            If IsNothing(conn) = False Then
                Using conn
                    ' MySqlCommand binds @ parameters by name, so the AddWithValue order need not
                    ' match the column list.
                    Dim cmdStr As String = "INSERT INTO " & TableName & " (`IdentNr`, `BildID`, `BildSize`) VALUES (@IdentNr, @BildID, @BildSize)"

                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(cmdStr, conn)
                        cmd.Parameters.AddWithValue("@IdentNr", c_left(IdentNr, 20))
                        cmd.Parameters.AddWithValue("@BildID", BildID)
                        cmd.Parameters.AddWithValue("@BildSize", BildSize)

                        Try
                            Call conn.Open()
                            cmd.ExecuteScalar()
                            Call conn.Close()
                            bRück = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                Call conn.Close()
                            End If

                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bRück
    End Function

    ''' <summary>
    ''' Writes all three data columns to the row whose ID equals this object's ID, so ID has to be
    ''' set, e.g. by Read, before calling.
    ''' </summary>
    Public Function Update() As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.Update "
        Update = False
        Try
            If dbMaterial.IsMySQL = True Then
                Update = UpdateMySQL()
            Else
                Update = UpdateAccess()
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Public Function UpdateAccess() As Boolean

        Dim sFN As String = "Function Tab_ArtikelBilder.Update "

        Dim bRück As Boolean = False

        Try
            Dim conn = dbMaterial.getConnOleDB()
            If IsNothing(conn) = False Then
                Using conn
                    Dim cmdStr As String = "UPDATE " & TableName & " SET  [IdentNr] = ?, [BildID] = ?, [BildSize] = ?  WHERE [ID] = ?"

                    Using cmd As New OleDbCommand(cmdStr, conn)
                        cmd.Parameters.Add("@IdentNr", OleDbType.VarChar).Value = c_left(IdentNr, 20)
                        cmd.Parameters.Add("@BildID", OleDbType.Integer).Value = BildID
                        cmd.Parameters.Add("@BildSize", OleDbType.Double).Value = BildSize

                        ' Added last because its ? is the last placeholder in the statement, after
                        ' the three SET values.
                        cmd.Parameters.Add("@ID", OleDbType.Integer).Value = ID

                        Try
                            Call conn.Open()
                            cmd.ExecuteScalar()
                            Call conn.Close()
                            ' True once the statement runs, even if no row has this ID, since the
                            ' affected-row count is not read.
                            bRück = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                Call conn.Close()
                            End If

                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bRück
    End Function
    ''' <summary>
    ''' MySQL counterpart of UpdateAccess with named parameters; it likewise returns True whether or
    ''' not a row matched ID.
    ''' </summary>
    Private Function UpdateMySQL() As Boolean

        Dim sFN As String = "Function Tab_ArtikelBilder.Update "

        Dim bRück As Boolean = False

        Try
            Dim conn = dbMaterial.getConnMySQL()
            If IsNothing(conn) = False Then
                Using conn
                    Dim cmdStr As String = "UPDATE " & TableName & " SET  `IdentNr`=@IdentNr, `BildID`=@BildID, `BildSize`=@BildSize  WHERE ID = @ID"

                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(cmdStr, conn)
                        cmd.Parameters.AddWithValue("@IdentNr", c_left(IdentNr, 20))
                        cmd.Parameters.AddWithValue("@BildID", BildID)
                        cmd.Parameters.AddWithValue("@BildSize", BildSize)

                        cmd.Parameters.AddWithValue("@ID", ID)

                        Try
                            Call conn.Open()
                            cmd.ExecuteScalar()
                            Call conn.Close()
                            bRück = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                Call conn.Close()
                            End If

                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return bRück
    End Function
    ''' <summary>
    ''' Like reads and writes, this picks database and connection from dbMaterial.
    ''' sFilter becomes the WHERE clause as is and may remove many rows; an empty filter gives
    ''' invalid SQL and returns False.
    ''' </summary>
    Public Function DeleteByFilter(ByVal sFilter As String) As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.DeleteByFilter "
        DeleteByFilter = False
        Try
            If dbMaterial.IsMySQL = True Then
                DeleteByFilter = DeleteByFilterMySQL(sFilter)
            Else
                DeleteByFilter = DeleteByFilterAccess(sFilter)
            End If

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Example: sFilter "BildID = 7" gives "Delete from ArtikelBilder where BildID = 7". Unlike the
    ''' reads, no * to % replacement is done here.
    ''' </summary>
    Private Function DeleteByFilterAccess(ByVal sFilter As String) As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.DeleteByFilterMySQL "
        DeleteByFilterAccess = False
        Try

            Dim conn = dbMaterial.getConnOleDB()
            If IsNothing(conn) = False Then
                Using conn
                    Dim cmdStr As String = "Delete from " & TableName & " where " & sFilter

                    Using cmd As New OleDbCommand(cmdStr, conn)
                        Try
                            Call conn.Open()
                            cmd.ExecuteScalar()
                            Call conn.Close()
                            ' True after the statement runs, whether or not any row was removed.
                            DeleteByFilterAccess = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                Call conn.Close()
                            End If

                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' MySQL counterpart of DeleteByFilterAccess with the same filter text and result rules.
    ''' </summary>
    Private Function DeleteByFilterMySQL(ByVal sFilter As String) As Boolean
        Dim sFN As String = "Function Tab_ArtikelBilder.DeleteByFilterAccess "
        DeleteByFilterMySQL = False
        Try

            Dim conn = dbMaterial.getConnMySQL()
            If IsNothing(conn) = False Then
                Using conn
                    Dim cmdStr As String = "Delete  from " & TableName & " where " & sFilter

                    Using cmd As New MySql.Data.MySqlClient.MySqlCommand(cmdStr, conn)
                        Try
                            Call conn.Open()
                            cmd.ExecuteScalar()
                            Call conn.Close()
                            DeleteByFilterMySQL = True
                        Catch ex As Exception
                            If conn.State <> ConnectionState.Closed Then
                                Call conn.Close()
                            End If

                            msgError(ex)
                        End Try
                    End Using
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

End Class
