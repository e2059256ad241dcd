''' <summary>
''' List of ArtikelOMD_Types rows of the SET database, read at construction.
''' </summary>
Public MustInherit Class Tab_ArtikelOMD_TypesList_Base
    Public Property DBGrp As String = "SET"
    Public Property Items As New List(Of Tab_ArtikelOMD_Types)

    ''' <summary>
    ''' sFilter and sOrderBy are SQL text of the active backend.
    ''' </summary>
    Public Sub New(sFilter As String, Optional sOrderBy As String = "")
        Dim sT As String = "Sub Tab_ArtikelOMD_TypesList.new " & sFilter
        Try
            DB_Check_Init(DBGrp)
            Dim dt As New DataTable
            Dim ok As Boolean
            ' Only the column quoting differs between the two branches: backticks for MySQL,
            ' brackets for Access. sFilter and sOrderBy are appended as plain text without
            ' parameters, and an empty sFilter or sOrderBy adds no clause.
            If dbSet.IsMySQL Then
                Dim SQL As String = "SELECT `ID`, `TypeName`, `Code`, `Beschreibung` FROM ArtikelOMD_Types"
                If c_len(sFilter) Then SQL &= " WHERE " & sFilter
                If Len(sOrderBy) Then SQL &= " ORDER BY " & sOrderBy
                Dim conn = dbSet.getConnMySQL()
                If Not IsNothing(conn) Then ok = DT_FromSQL_MySQL(conn, dt, SQL, "ArtikelOMD_Types", "ArtikelOMD_Types")
            Else
                Dim SQL As String = "SELECT [ID], [TypeName], [Code], [Beschreibung] FROM ArtikelOMD_Types"
                If c_len(sFilter) Then SQL &= " WHERE " & sFilter
                If Len(sOrderBy) Then SQL &= " ORDER BY " & sOrderBy
                Dim conn = dbSet.getConnOleDB()
                If Not IsNothing(conn) Then ok = DT_FromSQL_Access(conn, dt, SQL, "ArtikelOMD_Types", "ArtikelOMD_Types")
            End If
            ' Items stays empty when no connection was returned, when the fill reported failure or
            ' when an exception was raised; callers cannot tell these cases from a table with no
            ' matching rows.
            If ok Then
                For Each dr In dt.Rows
                    ' Each row becomes one new item in result order, so Items keeps the ordering
                    ' given by sOrderBy.
                    Dim t = New Tab_ArtikelOMD_Types()
                    t.ID = c_int(dr("ID"))
                    t.TypeName = c_str(dr("TypeName"))
                    t.Code = c_str(dr("Code"))
                    t.Beschreibung = c_str(dr("Beschreibung"))
                    Items.Add(t)
                Next
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub
End Class
