''' <summary>
''' Maps a single row of the ArtikelOMDPackagingUnit table onto public properties and writes those
''' properties back, running against either MySQL or an OleDb (Access) connection depending on
''' dbSet.IsMySQL. Each public operation (ReadByFilter, Insert, Update, DeleteByFilter) checks the
''' flag and hands off to a MySQL or Access twin that builds its own SQL text and parameters. Reads
''' fill the properties from the first matching row and record the outcome in NoMatch, while Insert
''' and Update send the current property values. Errors are never thrown to the caller; they go to
''' msgError and show up only as a False return. Read or set the properties first, then call Insert
''' or Update, which always write all thirteen columns.
''' </summary>
Public MustInherit Class Tab_ArtikelOMDPackagingUnit_Base

  ''' <summary>
  ''' Both constructors pass this group to DB_Check_Init, and the property initializers run before
  ''' either constructor body, so the value is already in place there.
  ''' </summary>
  Public Property DBGrp As String = "SET"
  ''' <summary>
  ''' Every SELECT, INSERT, UPDATE and DELETE text is built from this value, so it names the target
  ''' table for all of them.
  ''' </summary>
  Public Property TableName As String = "ArtikelOMDPackagingUnit"
  ''' <summary>
  ''' Each reader sets this to True before querying and back to False only once a row has been
  ''' copied, so a missing connection, an empty result or an exception all leave it True.
  ''' </summary>
  Public Property NoMatch As Boolean = False
  ''' <summary>
  ''' Row key: Read filters on it, Update matches on it in its WHERE clause, and Update never
  ''' changes it.
  ''' </summary>
  Public Property GUID As String = ""
  Public Property IdentNr As String = ""
  Public Property packagingType As String = ""
  Public Property quantity As String = ""
  Public Property gtin As String = ""
  ''' <summary>
  ''' The measure and weight columns are read as Double. When a read finds no row, these and all
  ''' other properties keep whatever values they held before.
  ''' </summary>
  Public Property measureA As Double = 0
  Public Property unitA As String = ""
  Public Property measureB As Double = 0
  Public Property unitB As String = ""
  Public Property measureC As Double = 0
  Public Property unitC As String = ""
  Public Property weight As Double = 0
  Public Property weightUnit As String = ""

  Public Sub New()
    DB_Check_Init(DBGrp)
  End Sub

  ''' <summary>
  ''' Loads the row at once. Read's result is not returned, so callers must check NoMatch to learn
  ''' whether the GUID was found.
  ''' </summary>
  Public Sub New(ByVal _GUID As String)
    Dim sMSG As String = "Sub Tab_ArtikelOMDPackagingUnit.new " & _GUID
    Try
      DB_Check_Init(DBGrp)
      GUID = _GUID
      Read(GUID)
    Catch ex As Exception
      msgError(ex)
    End Try
  End Sub

  Public Function Read(ByVal _GUID As String) As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.Read " & _GUID
    Try
      ' GUID is set before the query, so after a miss it still holds the requested key and not an
      ' older one.
      GUID = _GUID
      ' The GUID goes in as a parameter, so no character of it can end the condition.
      ReadByFilter("GUID = ?", "", {GUID})
    Catch ex As Exception
      msgError(ex)
    End Try
    ' True only when a row was copied. For example, an unknown GUID leaves NoMatch True and gives
    ' False.
    Return Not NoMatch
  End Function

  ''' <summary>
  ''' sFilter is a raw SQL condition and sOrderBy a raw ORDER BY list, both appended as text. With
  ''' an empty filter, the first row of the whole table is read. Each "?" in sFilter takes the next
  ''' of vals as a parameter.
  ''' </summary>
  Public Function ReadByFilter(ByVal sFilter As String, Optional sOrderBy As String = "", Optional vals() As Object = Nothing) As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.ReadByFilter " & sFilter

    Try
      ' The backend is picked on every call rather than once per object.
      If dbSet.IsMySQL Then
        ' A missing vals array becomes an empty one, so the parameter loops in both readers can
        ' run without a null check.
        ReadByFilterMySQL(sFilter, sOrderBy, If(vals, {}))
      Else
        ReadByFilterAccess(sFilter, sOrderBy, If(vals, {}))
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return Not NoMatch
  End Function

  Private Function ReadByFilterAccess(ByVal sFilter As String, sOrderBy As String, vals() As Object) As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.ReadByFilterAccess " & sFilter
    Try
      ' Reset here so that a result from an earlier read cannot survive this one.
      NoMatch = True
      Dim conn = dbSet.getConnOleDB
      ' With no connection nothing is queried and NoMatch stays True, so the caller gets False.
      If IsNothing(conn) = False Then
        Using conn
          Dim sSQL As String = "SELECT * FROM " & TableName
          ' Len gives a nonzero number for any non-empty text, and VB reads that as True, so an
          ' empty filter adds no WHERE clause.
          If Len(sFilter) Then
            ' Every asterisk in the condition becomes a percent sign, so "IdentNr LIKE 'AB*'" is
            ' sent as "IdentNr LIKE 'AB%'". Asterisks elsewhere in the condition change too.
            sFilter = Replace(sFilter, "*", "%")
            sSQL &= " WHERE " & sFilter
          End If
          ' Only the first row is copied, so the ORDER BY text is what decides which row wins when
          ' several match.
          If Len(sOrderBy) Then sSQL &= " ORDER BY " & sOrderBy
          Using cmd As New OleDb.OleDbCommand(sSQL, conn)
            ' OleDb binds "?" placeholders by position, not by name, so vals must be in the same
            ' order as the question marks in sFilter.
            For Each v In vals
              cmd.Parameters.AddWithValue("?", v)
            Next
            Try
              conn.Open()
              Dim rst = cmd.ExecuteReader
              ' At most one row is copied: Exit Do leaves the loop after the first one.
              Do While rst.Read
                GUID = Col_Str(rst, "GUID")
                IdentNr = Col_Str(rst, "IdentNr")
                packagingType = Col_Str(rst, "packagingType")
                quantity = Col_Str(rst, "quantity")
                gtin = Col_Str(rst, "gtin")
                measureA = Col_dbl(rst, "measureA")
                unitA = Col_Str(rst, "unitA")
                measureB = Col_dbl(rst, "measureB")
                unitB = Col_Str(rst, "unitB")
                measureC = Col_dbl(rst, "measureC")
                unitC = Col_Str(rst, "unitC")
                weight = Col_dbl(rst, "weight")
                weightUnit = Col_Str(rst, "weightUnit")

                NoMatch = False
                Exit Do
              Loop
              ' The reader is not closed explicitly. Closing the connection here, plus the outer
              ' Using, releases it.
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
    Return Not NoMatch
  End Function

  Private Function ReadByFilterMySQL(ByVal sFilter As String, sOrderBy As String, vals() As Object) As Boolean
    ' The MySQL path resets NoMatch and reads only the first row, just like the Access path.
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.Read " & GUID
    Try
      NoMatch = True
      Dim conn = dbSet.getConnMySQL
      If IsNothing(conn) = False Then
        Using conn
          Dim sSQL As String = "SELECT * FROM " & TableName
          If Len(sFilter) Then
            sFilter = Replace(sFilter, "*", "%")
            ' The condition goes through Filter_MySQLPars together with vals before it is
            ' appended. The parameters bound below are named @p0, @p1 and so on, so the condition
            ' text must refer to those names.
            sSQL &= " WHERE " & Filter_MySQLPars(sFilter, vals)
          End If
          If Len(sOrderBy) Then sSQL &= " ORDER BY " & sOrderBy
          Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sSQL, conn)
            ' The parameter name comes from the array index: with vals = {"X", 5}, "X" is bound as
            ' @p0 and 5 as @p1.
            For i = 0 To vals.Length - 1
              cmd.Parameters.AddWithValue("@p" & i, vals(i))
            Next
            Try
              conn.Open()
              Dim rst = cmd.ExecuteReader
              Do While rst.Read
                GUID = Col_Str(rst, "GUID")
                IdentNr = Col_Str(rst, "IdentNr")
                packagingType = Col_Str(rst, "packagingType")
                quantity = Col_Str(rst, "quantity")
                gtin = Col_Str(rst, "gtin")
                measureA = Col_dbl(rst, "measureA")
                unitA = Col_Str(rst, "unitA")
                measureB = Col_dbl(rst, "measureB")
                unitB = Col_Str(rst, "unitB")
                measureC = Col_dbl(rst, "measureC")
                unitC = Col_Str(rst, "unitC")
                weight = Col_dbl(rst, "weight")
                weightUnit = Col_Str(rst, "weightUnit")

                NoMatch = False
                Exit Do
              Loop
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
    Return Not NoMatch
  End Function

  ''' <summary>
  ''' Returns True when the INSERT ran without an exception. Nothing here checks for an existing row
  ''' with the same GUID first.
  ''' </summary>
  Public Function Insert() As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.Insert "
    Dim ret As Boolean = False
    Try
      If dbSet.IsMySQL Then
        ret = InsertMySQL()
      Else
        ret = InsertAccess()
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  Private Function InsertAccess() As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.InsertAccess "
    Dim ret As Boolean = False
    Try
      Dim conn = dbSet.getConnOleDB
      If IsNothing(conn) = False Then
        Using conn
          ' The column names are bracket-quoted for Access, and the thirteen "?" markers are
          ' filled strictly in the order the parameters are added below.
          Dim sSQL As String = "INSERT INTO " & TableName & " ([GUID], [IdentNr], [packagingType], [quantity], [gtin], [measureA], [unitA], [measureB], [unitB], [measureC], [unitC], [weight], [weightUnit]) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
          Using cmd As New OleDb.OleDbCommand(sSQL, conn)
            With cmd
              ' The parameter names are only labels, because OleDb matches by position. Each
              ' string passes through c_left with the same width used in UpdateAccess and both
              ' MySQL methods.
              .Parameters.Add("@GUID", OleDb.OleDbType.VarChar).Value = c_left(Me.GUID, 36)
              .Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(Me.IdentNr, 20)
              .Parameters.Add("@packagingType", OleDb.OleDbType.VarChar).Value = c_left(Me.packagingType, 50)
              .Parameters.Add("@quantity", OleDb.OleDbType.VarChar).Value = c_left(Me.quantity, 50)
              .Parameters.Add("@gtin", OleDb.OleDbType.VarChar).Value = c_left(Me.gtin, 20)
              ' The numeric fields are typed as Double here, while the MySQL path lets
              ' AddWithValue take the type from the Double property.
              .Parameters.Add("@measureA", OleDb.OleDbType.Double).Value = Me.measureA
              .Parameters.Add("@unitA", OleDb.OleDbType.VarChar).Value = c_left(Me.unitA, 10)
              .Parameters.Add("@measureB", OleDb.OleDbType.Double).Value = Me.measureB
              .Parameters.Add("@unitB", OleDb.OleDbType.VarChar).Value = c_left(Me.unitB, 10)
              .Parameters.Add("@measureC", OleDb.OleDbType.Double).Value = Me.measureC
              .Parameters.Add("@unitC", OleDb.OleDbType.VarChar).Value = c_left(Me.unitC, 10)
              .Parameters.Add("@weight", OleDb.OleDbType.Double).Value = Me.weight
              .Parameters.Add("@weightUnit", OleDb.OleDbType.VarChar).Value = c_left(Me.weightUnit, 10)
            End With
            Try
              conn.Open()
              ' ExecuteScalar is used for a statement that returns no rows. What matters is only
              ' that it completes without an exception.
              cmd.ExecuteScalar()
              conn.Close()
              ' Set only after the statement and the close both succeed, so any failure above
              ' leaves the result False.
              ret = True
            Catch ex As Exception
              ' ConnectionState.Closed is zero, so any nonzero state means the connection is still
              ' open and gets closed before the error is reported.
              If conn.State Then conn.Close()
              msgError(ex)
            End Try
          End Using
        End Using
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  Private Function InsertMySQL() As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.InsertMySQL "
    Dim ret As Boolean = False
    Try
      Dim conn = dbSet.getConnMySQL
      If IsNothing(conn) = False Then
        Using conn
          ' Backtick-quoted columns with named placeholders, which MySqlClient matches by name.
          ' Adding the parameters in a different order would still bind correctly.
          Dim sSQL As String = "INSERT INTO " & TableName & " (`GUID`, `IdentNr`, `packagingType`, `quantity`, `gtin`, `measureA`, `unitA`, `measureB`, `unitB`, `measureC`, `unitC`, `weight`, `weightUnit`) VALUES (@GUID, @IdentNr, @packagingType, @quantity, @gtin, @measureA, @unitA, @measureB, @unitB, @measureC, @unitC, @weight, @weightUnit)"
          Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sSQL, conn)
            With cmd
              .Parameters.AddWithValue("@GUID", c_left(Me.GUID, 36))
              .Parameters.AddWithValue("@IdentNr", c_left(Me.IdentNr, 20))
              .Parameters.AddWithValue("@packagingType", c_left(Me.packagingType, 50))
              .Parameters.AddWithValue("@quantity", c_left(Me.quantity, 50))
              .Parameters.AddWithValue("@gtin", c_left(Me.gtin, 20))
              .Parameters.AddWithValue("@measureA", Me.measureA)
              .Parameters.AddWithValue("@unitA", c_left(Me.unitA, 10))
              .Parameters.AddWithValue("@measureB", Me.measureB)
              .Parameters.AddWithValue("@unitB", c_left(Me.unitB, 10))
              .Parameters.AddWithValue("@measureC", Me.measureC)
              .Parameters.AddWithValue("@unitC", c_left(Me.unitC, 10))
              .Parameters.AddWithValue("@weight", Me.weight)
              .Parameters.AddWithValue("@weightUnit", c_left(Me.weightUnit, 10))
            End With
            Try
              conn.Open()
              cmd.ExecuteScalar()
              conn.Close()
              ret = True
            Catch ex As Exception
              If conn.State Then conn.Close()
              msgError(ex)
            End Try
          End Using
        End Using
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' Rewrites every column except GUID on the row whose GUID matches the current property value.
  ''' </summary>
  Public Function Update() As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.Update "
    Dim ret As Boolean = False
    Try
      If dbSet.IsMySQL Then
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
  ''' Returns True whenever the statement runs without an exception, including when no row has the
  ''' given GUID.
  ''' </summary>
  Public Function UpdateAccess() As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.Update "
    Dim ret As Boolean = False
    Try
      Dim conn = dbSet.getConnOleDB
      If IsNothing(conn) = False Then
        Using conn
          ' GUID is left out of the SET list and used only in WHERE, so the key of the row never
          ' changes.
          Dim sSQL As String = "UPDATE " & TableName & " SET " &
          " [IdentNr] = ?," &
          " [packagingType] = ?," &
          " [quantity] = ?," &
          " [gtin] = ?," &
          " [measureA] = ?," &
          " [unitA] = ?," &
          " [measureB] = ?," &
          " [unitB] = ?," &
          " [measureC] = ?," &
          " [unitC] = ?," &
          " [weight] = ?," &
          " [weightUnit] = ? " &
          " WHERE [GUID] = ?"
          Using cmd As New OleDb.OleDbCommand(sSQL, conn)
            With cmd
              .Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(Me.IdentNr, 20)
              .Parameters.Add("@packagingType", OleDb.OleDbType.VarChar).Value = c_left(Me.packagingType, 50)
              .Parameters.Add("@quantity", OleDb.OleDbType.VarChar).Value = c_left(Me.quantity, 50)
              .Parameters.Add("@gtin", OleDb.OleDbType.VarChar).Value = c_left(Me.gtin, 20)
              .Parameters.Add("@measureA", OleDb.OleDbType.Double).Value = Me.measureA
              .Parameters.Add("@unitA", OleDb.OleDbType.VarChar).Value = c_left(Me.unitA, 10)
              .Parameters.Add("@measureB", OleDb.OleDbType.Double).Value = Me.measureB
              .Parameters.Add("@unitB", OleDb.OleDbType.VarChar).Value = c_left(Me.unitB, 10)
              .Parameters.Add("@measureC", OleDb.OleDbType.Double).Value = Me.measureC
              .Parameters.Add("@unitC", OleDb.OleDbType.VarChar).Value = c_left(Me.unitC, 10)
              .Parameters.Add("@weight", OleDb.OleDbType.Double).Value = Me.weight
              .Parameters.Add("@weightUnit", OleDb.OleDbType.VarChar).Value = c_left(Me.weightUnit, 10)
              ' Added last because the WHERE placeholder comes last in the statement. With
              ' positional binding, moving this line would compare GUID with the wrong value.
              .Parameters.Add("@GUID", OleDb.OleDbType.VarChar).Value = c_left(Me.GUID, 36)
            End With
            Try
              conn.Open()
              cmd.ExecuteScalar()
              conn.Close()
              ret = True
            Catch ex As Exception
              If conn.State Then conn.Close()
              msgError(ex)
            End Try
          End Using
        End Using
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  Private Function UpdateMySQL() As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.Update "
    Dim ret As Boolean = False
    Try
      Dim conn = dbSet.getConnMySQL
      If IsNothing(conn) = False Then
        Using conn
          Dim sSQL As String = "UPDATE " & TableName & " SET " &
          " `IdentNr`=@IdentNr," &
          " `packagingType`=@packagingType," &
          " `quantity`=@quantity," &
          " `gtin`=@gtin," &
          " `measureA`=@measureA," &
          " `unitA`=@unitA," &
          " `measureB`=@measureB," &
          " `unitB`=@unitB," &
          " `measureC`=@measureC," &
          " `unitC`=@unitC," &
          " `weight`=@weight," &
          " `weightUnit`=@weightUnit " &
          " WHERE GUID = @GUID"
          Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sSQL, conn)
            With cmd
              .Parameters.AddWithValue("@IdentNr", c_left(Me.IdentNr, 20))
              .Parameters.AddWithValue("@packagingType", c_left(Me.packagingType, 50))
              .Parameters.AddWithValue("@quantity", c_left(Me.quantity, 50))
              .Parameters.AddWithValue("@gtin", c_left(Me.gtin, 20))
              .Parameters.AddWithValue("@measureA", Me.measureA)
              .Parameters.AddWithValue("@unitA", c_left(Me.unitA, 10))
              .Parameters.AddWithValue("@measureB", Me.measureB)
              .Parameters.AddWithValue("@unitB", c_left(Me.unitB, 10))
              .Parameters.AddWithValue("@measureC", Me.measureC)
              .Parameters.AddWithValue("@unitC", c_left(Me.unitC, 10))
              .Parameters.AddWithValue("@weight", Me.weight)
              .Parameters.AddWithValue("@weightUnit", c_left(Me.weightUnit, 10))
              ' The key passes through c_left with width 36, as on insert, so the compared value
              ' is formed the same way as the stored one.
              .Parameters.AddWithValue("@GUID", c_left(Me.GUID, 36))
            End With
            Try
              conn.Open()
              cmd.ExecuteScalar()
              conn.Close()
              ret = True
            Catch ex As Exception
              If conn.State Then conn.Close()
              msgError(ex)
            End Try
          End Using
        End Using
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  ''' <summary>
  ''' sFilter is inserted as raw SQL with no parameters, and every row it matches is removed. Unlike
  ''' ReadByFilter, it gets no asterisk replacement.
  ''' </summary>
  Public Function DeleteByFilter(ByVal sFilter As String) As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.DeleteByFilter "
    Dim ret As Boolean = False
    Try
      If dbSet.IsMySQL Then
        ret = DeleteByFilterMySQL(sFilter)
      Else
        ret = DeleteByFilterAccess(sFilter)
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  Private Function DeleteByFilterAccess(ByVal sFilter As String) As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.DeleteByFilterMySQL "
    Dim ret As Boolean = False
    Try
      Dim conn = dbSet.getConnOleDB
      If IsNothing(conn) = False Then
        Using conn
          ' An empty filter leaves a bare "where" with no condition, so the statement fails,
          ' msgError is called and the method returns False instead of clearing the table.
          Dim sSQL As String = "Delete from " & TableName & " where " & sFilter
          Using cmd As New OleDb.OleDbCommand(sSQL, conn)
            Try
              conn.Open()
              ' Success means only that no exception occurred. The number of deleted rows is not
              ' checked, so a filter matching nothing still gives True.
              cmd.ExecuteScalar()
              conn.Close()
              ret = True
            Catch ex As Exception
              If conn.State Then conn.Close()
              msgError(ex)
            End Try
          End Using
        End Using
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function

  Private Function DeleteByFilterMySQL(ByVal sFilter As String) As Boolean
    Dim sMSG As String = "Function Tab_ArtikelOMDPackagingUnit.DeleteByFilterAccess "
    Dim ret As Boolean = False
    Try
      Dim conn = dbSet.getConnMySQL
      If IsNothing(conn) = False Then
        Using conn
          ' Built the same way as the Access statement: the raw filter follows "where" directly,
          ' so an empty filter fails in the same way.
          Dim sSQL As String = "Delete  from " & TableName & " where " & sFilter
          Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sSQL, conn)
            Try
              conn.Open()
              cmd.ExecuteScalar()
              conn.Close()
              ret = True
            Catch ex As Exception
              ' As in the other writers, the connection is closed before reporting if an error
              ' left it open, and the Using blocks then dispose it.
              If conn.State Then conn.Close()
              msgError(ex)
            End Try
          End Using
        End Using
      End If
    Catch ex As Exception
      msgError(ex)
    End Try
    Return ret
  End Function
End Class
