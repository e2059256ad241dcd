' Shared database helpers for MySQL and OleDb backends. They create the global DB handles from
' modGlobals on demand, build connections and commands from connection strings supplied by
' cIniFile, run single-value lookups, fill DataTables and DataSets, and read typed column values
' from rows and readers. Connections are created unopened; the query helpers open them and dispose
' them through Using blocks, including connections handed in by the caller. Most helpers catch
' every exception, either reporting it through msgError or swallowing it, and signal failure by
' returning False, an empty string or a default value.
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb


Module modDB

    Public Const TAB_NAME_INI As String = "ini"
    Public Const TAB_NAME_StdrdWerte As String = "StdrdWerte"

    Public Const TAB_NAME_TAPI_Anrufe As String = "TAPI_Anrufe"
    Public Const TAB_NAME_TAPI_AnrufeServer As String = "TAPI_AnrufeServer"
    Public Const TAB_NAME_TAPI_Events As String = "TAPI_Events"
    Public Const TAB_NAME_TAPI_TelIdx As String = "TAPI_TelIdx"

    Public Const TAB_NAME_Mitarb As String = "Mitarb"


    Public Const TAB_NAME_LfZahlAuftragSepa As String = "LfZahlAuftragSepa"
    Public Const TAB_NAME_LfZahlAuftragSepaPos As String = "LfZahlAuftragSepaPos"



    ''' <summary>
    ''' Creates the global DB handle for the group name only while it is still Nothing, so repeated
    ''' calls keep the first instance. A name that matches no Case creates nothing and still returns
    ''' True. If the DB constructor throws, msgError reports it and the result stays False.
    ''' </summary>
    Public Function DB_Check_Init(ByVal sDBGrp As String) As Boolean
        DB_Check_Init = False
        Try
            Select Case sDBGrp
                Case "ADRESSEN" : If IsNothing(dbAdressen) Then dbAdressen = New DB("ADRESSEN")
                Case "HWINI" : If IsNothing(dbHWINI) Then dbHWINI = New DB("HWINI")
                Case "STRUKTUR" : If IsNothing(dbStruktur) Then dbStruktur = New DB("STRUKTUR")
                Case "BESTELL" : If IsNothing(dbBestell) Then dbBestell = New DB("BESTELL")
                Case "DATEN" : If IsNothing(dbDaten) Then dbDaten = New DB("DATEN")
                Case "SET" : If IsNothing(dbSet) Then dbSet = New DB("SET")
                Case "MATERIAL" : If IsNothing(dbMaterial) Then dbMaterial = New DB("MATERIAL")
                Case "BRIEFE" : If IsNothing(dbBriefe) Then dbBriefe = New DB("BRIEFE")
            End Select
            DB_Check_Init = True
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function


    Public Function CmdPars_AddDate(ByRef cmd As MySqlCommand, ByVal sFldname As String, ByVal dateValue As Date) As Boolean  '
        CmdPars_AddDate = False
        Try
            Dim bAbnorm As Boolean = False
            If dateValue < c_Date("1901-01-01") Then
                If dateValue > c_Date("1899-12-29") And dateValue < c_Date("1899-12-31") Then
                Else
                    bAbnorm = True
                End If
            End If
            If bAbnorm Then
                cmd.Parameters.Add("@" & sFldname, MySqlDbType.Date).Value = DBNull.Value
            Else
                cmd.Parameters.AddWithValue("@" & sFldname, dateValue)
            End If
            CmdPars_AddDate = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' OleDb counterpart with the same NULL rule, but both branches fix the parameter type to
    ''' OleDbType.Date instead of letting AddWithValue infer it. With ? placeholders OleDb binds by
    ''' position, so the call order must match the order of the marks in the SQL.
    ''' </summary>
    Public Function CmdPars_AddDate(ByRef cmd As OleDbCommand, ByVal sFldname As String, ByVal dateValue As Date) As Boolean  '
        CmdPars_AddDate = False
        Try
            Dim bAbnorm As Boolean = False
            If dateValue < c_Date("1901-01-01") Then
                If dateValue > c_Date("1899-12-29") And dateValue < c_Date("1899-12-31") Then
                Else
                    bAbnorm = True
                End If
            End If

            If bAbnorm Then
                cmd.Parameters.Add("@" & sFldname, OleDbType.Date).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@" & sFldname, OleDbType.Date).Value = dateValue
            End If
            CmdPars_AddDate = True
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Sends only the time-of-day part as a MySQL TIME value, so a Date at 14:30:00 on any day
    ''' becomes the TimeSpan 14:30:00. The NULL branch types its parameter as Date. Exceptions are
    ''' swallowed and give False.
    ''' </summary>
    Public Function CmdPars_AddTime_versuch(ByRef cmd As MySqlCommand, ByVal sFldname As String, ByVal dateValue As Date) As Boolean  '
        CmdPars_AddTime_versuch = False
        Try
            If dateValue < c_Date("0001-01-01") Then
                cmd.Parameters.Add("@" & sFldname, MySqlDbType.Date).Value = DBNull.Value
            Else
                cmd.Parameters.Add("@" & sFldname, MySqlDbType.Time).Value = dateValue.TimeOfDay
            End If
            CmdPars_AddTime_versuch = True
        Catch ex As Exception
        End Try
    End Function




    ''' <summary>
    ''' Creates, but does not open, a MySQL connection from the string cIniFile returns for
    ''' sDatabase, plus a command for sSQL bound to it. Both are passed back by reference, and the
    ''' caller opens and disposes them, as Table_GetValue2 does. If cIniFile is unset or the string
    ''' is rejected, msgError reports it and the function returns False.
    ''' </summary>
    Public Function GetNewConnCMDMySQL(ByRef retConn As MySqlConnection, ByRef retCmd As MySqlCommand, _
                      ByVal sDatabase As String, ByVal sSQL As String) As Boolean
        GetNewConnCMDMySQL = False
        Try
            Dim sConnString As String = cIniFile.GetConnStrMySQL(sDatabase)
            retConn = New MySqlConnection(sConnString)
            retCmd = New MySqlCommand(sSQL, retConn)
            GetNewConnCMDMySQL = True
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function


    ''' <summary>
    ''' Returns an unopened MySQL connection for the named database. When building it throws,
    ''' msgError reports it and Nothing is returned; Table_GetValue checks for that before use.
    ''' </summary>
    Public Function GetNewConnectionMySQL(database As String) As MySqlConnection
        Dim cSource As String = "Function modDB.GetNewConnection " & database
        GetNewConnectionMySQL = Nothing
        Try
            Dim sConnString As String = cIniFile.GetConnStrMySQL(database)
            GetNewConnectionMySQL = New MySqlConnection(sConnString)

        Catch ex As Exception
            msgError(ex)
        End Try
    End Function


    ''' <summary>
    ''' Builds the connection from the string cIniFile.GetConnStrAccess supplies. Nothing is
    ''' returned after msgError on failure.
    ''' </summary>
    Public Function GetNewConnectionAccess(database As String) As MySqlConnection
        Dim cSource As String = "Function modDB.GetNewConnection " & database
        GetNewConnectionAccess = Nothing
        Try
            Dim sConnString As String = cIniFile.GetConnStrAccess(database)
            GetNewConnectionAccess = New MySqlConnection(sConnString)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function


    'Neu 2019--------------------------------------------------------------------------
    Public Function Table_GetValue2(ByVal Table As String, ByVal Field As String, ByVal Filter As String, _
                              ByVal database As String) As String
        ' Returns the value of Field from the first row as text, or an empty string when no row
        ' matches or anything fails. Table, Field and Filter go into the SQL text verbatim, so
        ' Filter must be a complete WHERE condition with its own quoting. The Using blocks dispose
        ' the connection and command that GetNewConnCMDMySQL created.
        Dim cSource As String = "Function modDB.Table_GetValue " & Table & " " & Field & " " & Filter
        Table_GetValue2 = ""
        Try
            Dim conn As MySqlConnection = Nothing
            Dim cmd As MySqlCommand = Nothing
            Dim sSQL As String = "Select " & Field & " FROM " & Table & " WHERE " & Filter
            If GetNewConnCMDMySQL(conn, cmd, database, sSQL) Then
                Using conn
                    Using cmd
                        Try
                            conn.Open()
                            Dim reader = cmd.ExecuteReader()
                            While reader.Read()
                                ' Backticks that quote the column in the SQL are stripped for the
                                ' reader lookup, so "`Wert`" is read as column Wert. Exit While
                                ' stops after the first row, and any further rows are ignored.
                                Field = Field.Replace("`", "")
                                Table_GetValue2 = reader(Field).ToString
                                Exit While
                            End While
                            conn.Close()
                        Catch ex As Exception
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
    ''' Works like Table_GetValue2, but the connection comes from GetNewConnectionMySQL and the
    ''' command is created here. A Nothing connection skips the query and leaves the result empty.
    ''' </summary>
    Public Function Table_GetValue(ByVal Table As String, ByVal Field As String, ByVal Filter As String, _
                              ByVal database As String) As String
        Dim cSource As String = "Function modDB.Table_GetValue " & Table & " " & Field & " " & Filter
        Table_GetValue = ""
        Try
            Dim connection As MySqlConnection = GetNewConnectionMySQL(database)
            If Not IsNothing(connection) Then
                Using connection
                    Dim sSQL As String = "Select " & Field & " FROM " & Table & " WHERE " & Filter
                    Using command As New MySqlCommand(sSQL, connection)
                        Try
                            connection.Open()
                            Dim reader = command.ExecuteReader()
                            While reader.Read()
                                Field = Field.Replace("`", "")
                                Table_GetValue = reader(Field).ToString
                                Exit While
                            End While
                            connection.Close()
                        Catch ex As Exception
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
    ''' Fills a new DataSet named "Dataset" with the query result under TableName and hands that
    ''' table back through DT. The adapter opens and closes a closed connection itself. The Using
    ''' block then disposes the caller's connection, so conn cannot be used again afterwards. On
    ''' error msgError reports it and the function keeps its default result, False.
    ''' </summary>
    Public Function DT_FromSQL_MySQL(ByRef conn As MySqlConnection,
                              ByRef DT As DataTable,
                              ByVal SQL As String,
                              ByVal TableName As String,
                              ByVal ConnTable As String) As Boolean
        Dim cSource As String = "Function modDB.DS_AddTableFromSQL " & SQL
        Try
            Using conn
                Dim DataAdapter = New MySqlDataAdapter(SQL, conn)
                Dim ds = New DataSet("Dataset")
                DataAdapter.Fill(ds, TableName)
                DT = ds.Tables(TableName)
                DT_FromSQL_MySQL = True
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function


    ''' <summary>
    ''' OleDb counterpart of DT_FromSQL_MySQL, with the same disposal of the connection passed in
    ''' and the same result rules.
    ''' </summary>
    Public Function DT_FromSQL_Access(ByRef conn As OleDbConnection,
                              ByRef DT As DataTable,
                              ByVal SQL As String,
                              ByVal TableName As String,
                              ByVal ConnTable As String) As Boolean
        Dim cSource As String = "Function modDB.DS_AddTableFromSQL " & SQL
        Try
            Using conn
                Dim DataAdapter = New OleDbDataAdapter(SQL, conn)
                Dim ds = New DataSet("Dataset")
                DataAdapter.Fill(ds, TableName)
                DT = ds.Tables(TableName)
                DT_FromSQL_Access = True
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    '---------------------------------------------------------------------------------


    Public Function DS_AddTableFromSQL(ByRef conn As MySqlConnection,
                              ByRef DS As DataSet,
                              ByVal SQL As String,
                              ByVal TableName As String,
                              ByVal ConnTable As String) As Boolean
        ' Fills the query result into the caller's DataSet under TableName. If a table with that
        ' name already exists, Fill adds the rows to it rather than replacing it. The connection
        ' passed in is disposed afterwards, and failures give False after msgError.
        Dim cSource As String = "Function modDB.DS_AddTableFromSQL " & SQL
        Try
            Using conn
                Dim DataAdapter = New MySqlDataAdapter(SQL, conn)
                DataAdapter.Fill(DS, TableName)
                DS_AddTableFromSQL = True
            End Using
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads a DataRow column through the c_* converter for the target type. A missing column or a
    ''' failed conversion is swallowed and yields the preset default: 0, False or an empty string.
    ''' </summary>
    Public Function Col_int(ByVal row As System.Data.DataRow, sCol As String) As Integer
        Col_int = 0
        Try
            Col_int = c_int(row.Item(sCol))
        Catch ex As Exception
        End Try
    End Function


    Public Function Col_lng(ByVal row As System.Data.DataRow, sCol As String) As Long
        Col_lng = 0
        Try
            Col_lng = c_lng(row.Item(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_bool(ByVal row As System.Data.DataRow, sCol As String) As Boolean
        Col_bool = 0
        Try
            Col_bool = c_bool(row.Item(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_Str(ByVal row As System.Data.DataRow, sCol As String) As String
        Col_Str = ""
        Try
            Col_Str = c_str(row.Item(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_dbl(ByVal row As System.Data.DataRow, sCol As String) As Double
        Col_dbl = 0
        Try
            Col_dbl = c_dbl(row.Item(sCol))
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' No preset value is given here, so a failed read returns the default Date value,
    ''' Date.MinValue.
    ''' </summary>
    Public Function Col_date(ByVal row As System.Data.DataRow, sCol As String) As Date
        Try
            Col_date = c_Date(row.Item(sCol))
        Catch ex As Exception
        End Try
    End Function

    '---------------------------------------------------------------------------------

    Public Function Col_int(ByVal dr As MySqlDataReader, sCol As String) As Integer
        ' The reader overloads work like the DataRow versions, but on the current row of an open
        ' MySQL or OleDb reader, which Read must already have positioned. They return the same
        ' defaults on failure.
        Col_int = 0
        Try
            Col_int = c_int(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_int(ByVal dr As OleDbDataReader, sCol As String) As Integer
        Col_int = 0
        Try
            Col_int = c_int(dr(sCol))
        Catch ex As Exception
        End Try
    End Function


    Public Function Col_lng(ByVal dr As MySqlDataReader, sCol As String) As Long
        Col_lng = 0
        Try
            Col_lng = c_lng(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_lng(ByVal dr As OleDbDataReader, sCol As String) As Long
        Col_lng = 0
        Try
            Col_lng = c_lng(dr(sCol))
        Catch ex As Exception
        End Try
    End Function


    Public Function Col_bool(ByVal dr As MySqlDataReader, sCol As String) As Boolean
        Col_bool = 0
        Try
            Col_bool = c_bool(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_bool(ByVal dr As OleDbDataReader, sCol As String) As Boolean
        Col_bool = 0
        Try
            Col_bool = c_bool(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_Str(ByVal dr As MySqlDataReader, sCol As String, Optional iLen As Integer = 0) As String
        Col_Str = ""
        Try
            Col_Str = c_str(dr(sCol))
            ' An iLen above zero cuts the text to at most iLen characters, so "Hauptstr" with iLen
            ' 4 gives "Haup". A value of 0 or below keeps the whole string.
            If iLen > 0 Then Col_Str = Left(Col_Str, iLen)
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_Str(ByVal dr As OleDbDataReader, sCol As String, Optional iLen As Integer = 0) As String
        Col_Str = ""
        Try
            Col_Str = c_str(dr(sCol))
            If iLen > 0 Then Col_Str = Left(Col_Str, iLen)
        Catch ex As Exception
        End Try
    End Function


    Public Function Col_dbl(ByVal dr As MySqlDataReader, sCol As String) As Double
        Col_dbl = 0
        Try
            Col_dbl = c_dbl(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_dbl(ByVal dr As OleDbDataReader, sCol As String) As Double
        Col_dbl = 0
        Try
            Col_dbl = c_dbl(dr(sCol))
        Catch ex As Exception
        End Try
    End Function


    Public Function Col_date(ByVal dr As MySqlDataReader, sCol As String) As Date
        Try
            Col_date = c_Date(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    Public Function Col_date(ByVal dr As OleDbDataReader, sCol As String) As Date
        Try
            Col_date = c_Date(dr(sCol))
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns True only for a table that is not Nothing and has at least one row; a Nothing table
    ''' gives False rather than an exception.
    ''' </summary>
    Public Function DT_HasRows(ByRef dt As DataTable) As Boolean
        DT_HasRows = False
        Try
            If dt IsNot Nothing Then If dt.Rows.Count > 0 Then DT_HasRows = True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Turns the "?" marks of a filter into @p0, @p1, ... for MySQL; a filter without values stays as it is.
    ''' </summary>
    Public Function Filter_MySQLPars(sFilter As String, vals() As Object) As String
        If vals.Length = 0 Then Return sFilter
        ' Every ? splits the text, and the placeholders are numbered from zero in order of
        ' appearance; their count is not compared with vals.Length. For example, "a = ? AND b = ?"
        ' splits into "a = ", " AND b = " and "", which gives "a = @p0 AND b = @p1". The caller
        ' must then add @p0 and @p1 in the same order.
        Dim parts = sFilter.Split("?"c)
        Dim s As String = parts(0)
        For i = 1 To parts.Length - 1
            s &= "@p" & (i - 1) & parts(i)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Deletes all rows of the article sIdentNr from a table of the group's database, in the active backend.
    ''' </summary>
    Public Function Table_DeleteByIdentNr(ByVal db As DB, ByVal Table As String, ByVal sIdentNr As String) As Boolean
        ' The table name is concatenated into the SQL, while the IdentNr value goes in as a
        ' parameter. db.IsMySQL selects the branch, and each branch disposes its own connection.
        ' True means the statement ran, even if no row matched.
        Dim cSource As String = "Function modDB.Table_DeleteByIdentNr " & Table & " " & sIdentNr
        Table_DeleteByIdentNr = False
        Try
            If db.IsMySQL Then
                Using conn As MySqlConnection = db.getConnMySQL()
                    If Not IsNothing(conn) Then
                        Using cmd As New MySqlCommand("DELETE FROM " & Table & " WHERE `IdentNr` = @IdentNr", conn)
                            cmd.Parameters.AddWithValue("@IdentNr", sIdentNr)
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            Table_DeleteByIdentNr = True
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDbConnection = db.getConnOleDB()
                    If Not IsNothing(conn) Then
                        ' OleDb matches the ? marker by position, so the parameter name is only a
                        ' label here. Brackets quote the column, where the MySQL branch uses
                        ' backticks.
                        Using cmd As New OleDbCommand("DELETE FROM " & Table & " WHERE [IdentNr] = ?", conn)
                            cmd.Parameters.Add("@IdentNr", OleDbType.VarChar).Value = sIdentNr
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            Table_DeleteByIdentNr = True
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

    '----------- SETTEN -------------------
    Private Function SetTabINI(ByVal sGrp As String, _
                            ByVal sVar As String, _
                            ByVal sWert As String) As Boolean
        ' Constructs Tab_INI for the group and variable. When it reports NoMatch, a new record is
        ' inserted with Grp and Wert set; otherwise the existing record is updated. Errors are
        ' swallowed and give False.
        SetTabINI = False
        Try
            Dim tINI As New Tab_INI(sGrp, sVar)
            tINI.Wert = sWert
            If tINI.NoMatch Then
                tINI.Grp = sGrp
                tINI.Wert = sWert
                tINI.Insert()
            Else
                tINI.Update()
            End If
            SetTabINI = True
        Catch ex As Exception
        End Try
    End Function


    Public Function SetStdWert(ByVal sFld As String, _
                            ByVal sWert As String) As Boolean
        ' Applies the same insert-or-update pattern to Tab_Stdrdwerte keyed by sFld, with
        ' exceptions swallowed and returning False.
        SetStdWert = False
        Try
            Dim tabSW As New Tab_Stdrdwerte(sFld)
            tabSW.Wert = sWert
            If tabSW.NoMatch Then
                tabSW.Insert()
            Else
                tabSW.Update()
            End If
            SetStdWert = True
        Catch ex As Exception
        End Try
    End Function

End Module
