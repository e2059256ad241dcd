Imports MySql.Data.MySqlClient

''' <summary>
''' One row of the OMD code table ArtikelOMD_Types (TypeName, Code, Beschreibung) in the SET database.
''' </summary>
Public MustInherit Class Tab_ArtikelOMD_Types_Base
    Public Property DBGrp As String = "SET"
    Public Property TableName As String = "ArtikelOMD_Types"
    ''' <summary>
    ''' NoMatch holds the read result: it is set True at the start of each read and cleared only
    ''' when a row was loaded, so it also stays True after a failed connection or an exception.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    Public Property ID As Integer = 0
    Public Property TypeName As String = ""
    Public Property Code As String = ""
    Public Property Beschreibung As String = ""

    Sub New()
        DB_Check_Init(DBGrp)
    End Sub
    Sub New(ByVal _ID As Integer)
        Dim sFunc As String = "Sub Tab_ArtikelOMD_Types.new " & _ID
        Try
            DB_Check_Init(DBGrp)
            ' ID is set before the read, so when no row has this ID the object keeps the requested
            ' ID, its other fields keep their defaults, and NoMatch is True.
            ID = _ID
            ReadByFilter("ID = ?", "", ID)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the first matching row. sFilter is SQL text; each "?" in it takes the next of vals as a
    ''' parameter.
    ''' </summary>
    Public Function ReadByFilter(sFilter As String, sOrderBy As String, ParamArray vals() As Object) As Boolean
        Dim sFunc As String = "Function Tab_ArtikelOMD_Types.ReadByFilter " & sFilter
        Try
            ' The return values of the backend functions are not used; the result comes from
            ' NoMatch, which both of them set. Example: ReadByFilter("ID = ?", "", 5) sends WHERE
            ' ID = ? with one positional parameter 5 on Access, and on MySQL it sends the filter
            ' built by Filter_MySQLPars with parameter @p0 = 5.
            If dbSet.IsMySQL Then
                ReadByFilterMySQL(sFilter, sOrderBy, vals)
            Else
                ReadByFilterAccess(sFilter, sOrderBy, vals)
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

    Private Function ReadByFilterAccess(sFilter As String, sOrderBy As String, vals() As Object) As Boolean
        Try
            NoMatch = True
            Using conn As OleDb.OleDbConnection = dbSet.getConnOleDB()
                If Not IsNothing(conn) Then
                    Dim sql As String = "SELECT * FROM " & TableName
                    ' Every asterisk in the filter text is replaced by %, so a filter such as
                    ' TypeName LIKE 'A*' reaches the database as TypeName LIKE 'A%'. OleDb binds
                    ' by position, so vals must be in the order of the question marks.
                    If Len(sFilter) Then sql &= " WHERE " & Replace(sFilter, "*", "%")
                    If Len(sOrderBy) Then sql &= " ORDER BY " & sOrderBy
                    Using cmd As New OleDb.OleDbCommand(sql, conn)
                        For Each v In vals
                            cmd.Parameters.AddWithValue("?", v)
                        Next
                        Try
                            conn.Open()
                            Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                            ' Only the first row is loaded and further matches are ignored, so
                            ' sOrderBy decides which row wins when several match.
                            While rdr.Read()
                                ID = Col_int(rdr, "ID")
                                TypeName = Col_Str(rdr, "TypeName")
                                Code = Col_Str(rdr, "Code")
                                Beschreibung = Col_Str(rdr, "Beschreibung")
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

    Private Function ReadByFilterMySQL(sFilter As String, sOrderBy As String, vals() As Object) As Boolean
        Try
            NoMatch = True
            Using conn As MySqlConnection = dbSet.getConnMySQL()
                If Not IsNothing(conn) Then
                    Dim sql As String = "SELECT * FROM " & TableName
                    ' The parameters are named @p0, @p1 and so on in the order of vals, so the
                    ' filter text returned by Filter_MySQLPars has to use those names for the
                    ' values to bind.
                    If Len(sFilter) Then sql &= " WHERE " & Filter_MySQLPars(Replace(sFilter, "*", "%"), vals)
                    If Len(sOrderBy) Then sql &= " ORDER BY " & sOrderBy
                    Using cmd As New MySqlCommand(sql, conn)
                        For i = 0 To vals.Length - 1
                            cmd.Parameters.AddWithValue("@p" & i, vals(i))
                        Next
                        Try
                            conn.Open()
                            Dim rdr As MySqlDataReader = cmd.ExecuteReader()
                            While rdr.Read()
                                ID = Col_int(rdr, "ID")
                                TypeName = Col_Str(rdr, "TypeName")
                                Code = Col_Str(rdr, "Code")
                                Beschreibung = Col_Str(rdr, "Beschreibung")
                                NoMatch = False
                                Exit While
                            End While
                            conn.Close()
                        Catch ex As Exception
                            ' Errors while opening or reading are reported here and do not reach
                            ' ReadByFilter's handler; the Using blocks still dispose the command
                            ' and the connection.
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
End Class
