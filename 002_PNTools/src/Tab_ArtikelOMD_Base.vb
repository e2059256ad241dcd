Imports MySql.Data.MySqlClient

''' <summary>
''' One OMD record of an article (ArtikelOMD, DB group SET), keyed by IdentNr: the raw data package
''' texts, their fetch times and the fields taken from them.
''' </summary>
Public MustInherit Class Tab_ArtikelOMD_Base
    ''' <summary>
    ''' DBGrp is set by its initializer before the constructor bodies run, so both constructors pass
    ''' "SET" to DB_Check_Init. TableName is quoted into every statement, with backticks on MySQL
    ''' and brackets on OleDb.
    ''' </summary>
    Public Property DBGrp As String = "SET"
    Public Property TableName As String = "ArtikelOMD"
    ''' <summary>
    ''' NoMatch turns True at the start of Read and False only once a row has been copied into the
    ''' fields; Insert and Update leave it alone.
    ''' </summary>
    Public Property NoMatch As Boolean = False

    ''' <summary>
    ''' IdentNr is the key: Read selects by it and Update's WHERE matches it. Neither Update
    ''' statement sets it, so the key of a stored row cannot be changed through this class.
    ''' </summary>
    Public Property IdentNr As String = ""
    Public Property LfKennz As String = ""
    Public Property gtin As String = ""
    Public Property manufacturerId As String = ""
    Public Property manufacturerIdType As String = ""
    Public Property manufacturerPid As String = ""
    Public Property supplierPid As String = ""
    ''' <summary>
    ''' basic through documents hold the raw package texts. They are written whole, without c_left,
    ''' and as LongVarChar on OleDb, unlike the short columns.
    ''' </summary>
    Public Property basic As String = ""
    Public Property additional As String = ""
    Public Property prices As String = ""
    Public Property descriptions As String = ""
    Public Property logistics As String = ""
    Public Property sparepartlists As String = ""
    Public Property pictures As String = ""
    Public Property documents As String = ""
    ''' <summary>
    ''' Each package text above has its own fetch time; all eight are written through
    ''' CmdPars_AddDate rather than as plain parameters.
    ''' </summary>
    Public Property GetTime_basic As Date
    Public Property GetTime_additional As Date
    Public Property GetTime_prices As Date
    Public Property GetTime_descriptions As Date
    Public Property GetTime_logistics As Date
    Public Property GetTime_sparepartlists As Date
    Public Property GetTime_pictures As Date
    Public Property GetTime_documents As Date
    Public Property bas_productType As String = ""
    Public Property bas_startOfValidity As String = ""
    Public Property bas_productShortDescr As String = ""
    Public Property bas_priceOnDemand As Boolean = False
    ''' <summary>
    ''' Prices and quantities are Doubles. Col_dbl fills them on read, and they get an explicit
    ''' Double type on the OleDb path.
    ''' </summary>
    Public Property add_minOrderQuantity As Double = 0
    Public Property add_minOrderUnit As String = ""
    Public Property pri_listPrice As Double = 0
    Public Property pri_listPrice_basis As Double = 0
    Public Property pri_listPrice_ME As String = ""
    Public Property pri_rrp As Double = 0
    Public Property pri_rrp_basis As Double = 0
    Public Property pri_rrp_ME As String = ""
    Public Property pri_netPrice As Double = 0
    Public Property pri_netPrice_basis As Double = 0
    Public Property pri_netPrice_ME As String = ""
    Public Property des_shorttext1 As String = ""
    Public Property des_shorttext2 As String = ""
    Public Property des_productDescr As String = ""
    Public Property des_marketingText As String = ""

    ' Columns after IdentNr, in the order of the parameters in Execute.
    Private Shared ReadOnly Cols() As String = {"LfKennz", "gtin", "manufacturerId", "manufacturerIdType", "manufacturerPid", "supplierPid", "basic",
        "additional", "prices", "descriptions", "logistics", "sparepartlists", "pictures", "documents",
        "GetTime_basic", "GetTime_additional", "GetTime_prices", "GetTime_descriptions", "GetTime_logistics",
        "GetTime_sparepartlists", "GetTime_pictures", "GetTime_documents", "bas_productType",
        "bas_startOfValidity", "bas_productShortDescr", "bas_priceOnDemand", "add_minOrderQuantity",
        "add_minOrderUnit", "pri_listPrice", "pri_listPrice_basis", "pri_listPrice_ME", "pri_rrp",
        "pri_rrp_basis", "pri_rrp_ME", "pri_netPrice", "pri_netPrice_basis", "pri_netPrice_ME", "des_shorttext1",
        "des_shorttext2", "des_productDescr", "des_marketingText"}

    ''' <summary>
    ''' Leaves every field at its default, IdentNr included. A caller filling fields for Insert must
    ''' set IdentNr, the only value that identifies the row.
    ''' </summary>
    Sub New()
        DB_Check_Init(DBGrp)
    End Sub

    ''' <summary>
    ''' IdentNr stays set when no row matches, so Insert writes the new row under it.
    ''' </summary>
    Sub New(ByVal _IdentNr As String)
        ' Read catches its own exceptions, so this Catch only sees a failure in DB_Check_Init or
        ' before Read is reached.
        Try
            DB_Check_Init(DBGrp)
            IdentNr = _IdentNr
            Read(IdentNr)
        Catch ex As Exception
            msgError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the row for the key into the fields through a DataTable. The adapter's Fill opens and
    ''' closes the connection itself, so no Open call is needed on either path.
    ''' </summary>
    Public Function Read(ByVal _IdentNr As String) As Boolean
        Try
            ' Set first, so a missing connection, an empty table or an exception all end with a
            ' False result.
            NoMatch = True
            ' The argument is kept even when no row matches, which lets Insert write a new row
            ' under it. The other fields are not cleared on a miss, though: values left from an
            ' earlier Read on the same object stay and would go into that Insert.
            IdentNr = _IdentNr
            Dim dt As New DataTable
            If dbSet.IsMySQL Then
                Using conn As MySqlConnection = dbSet.getConnMySQL()
                    If Not IsNothing(conn) Then
                        ' Only IdentNr is a parameter; the table name is joined into the text.
                        Using cmd As New MySqlCommand("SELECT * FROM `" & TableName & "` WHERE `IdentNr` = @IdentNr", conn)
                            cmd.Parameters.AddWithValue("@IdentNr", IdentNr)
                            Using da As New MySqlDataAdapter(cmd)
                                da.Fill(dt)
                            End Using
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbSet.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand("SELECT * FROM [" & TableName & "] WHERE [IdentNr] = ?", conn)
                            cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = IdentNr
                            Using da As New OleDb.OleDbDataAdapter(cmd)
                                da.Fill(dt)
                            End Using
                        End Using
                    End If
                End Using
            End If
            ' With no connection dt stays empty and this test fails, just as for a key with no
            ' row.
            If DT_HasRows(dt) Then
                ' Only the first row is taken; if several rows share the key, the others are
                ' ignored.
                Dim dr As DataRow = dt.Rows(0)
                ' The stored value replaces the argument, so after a hit IdentNr holds the key as
                ' the database has it.
                IdentNr = Col_Str(dr, "IdentNr")
                LfKennz = Col_Str(dr, "LfKennz")
                gtin = Col_Str(dr, "gtin")
                manufacturerId = Col_Str(dr, "manufacturerId")
                manufacturerIdType = Col_Str(dr, "manufacturerIdType")
                manufacturerPid = Col_Str(dr, "manufacturerPid")
                supplierPid = Col_Str(dr, "supplierPid")
                basic = Col_Str(dr, "basic")
                additional = Col_Str(dr, "additional")
                prices = Col_Str(dr, "prices")
                descriptions = Col_Str(dr, "descriptions")
                logistics = Col_Str(dr, "logistics")
                sparepartlists = Col_Str(dr, "sparepartlists")
                pictures = Col_Str(dr, "pictures")
                documents = Col_Str(dr, "documents")
                GetTime_basic = Col_date(dr, "GetTime_basic")
                GetTime_additional = Col_date(dr, "GetTime_additional")
                GetTime_prices = Col_date(dr, "GetTime_prices")
                GetTime_descriptions = Col_date(dr, "GetTime_descriptions")
                GetTime_logistics = Col_date(dr, "GetTime_logistics")
                GetTime_sparepartlists = Col_date(dr, "GetTime_sparepartlists")
                GetTime_pictures = Col_date(dr, "GetTime_pictures")
                GetTime_documents = Col_date(dr, "GetTime_documents")
                bas_productType = Col_Str(dr, "bas_productType")
                bas_startOfValidity = Col_Str(dr, "bas_startOfValidity")
                bas_productShortDescr = Col_Str(dr, "bas_productShortDescr")
                bas_priceOnDemand = Col_bool(dr, "bas_priceOnDemand")
                add_minOrderQuantity = Col_dbl(dr, "add_minOrderQuantity")
                add_minOrderUnit = Col_Str(dr, "add_minOrderUnit")
                pri_listPrice = Col_dbl(dr, "pri_listPrice")
                pri_listPrice_basis = Col_dbl(dr, "pri_listPrice_basis")
                pri_listPrice_ME = Col_Str(dr, "pri_listPrice_ME")
                pri_rrp = Col_dbl(dr, "pri_rrp")
                pri_rrp_basis = Col_dbl(dr, "pri_rrp_basis")
                pri_rrp_ME = Col_Str(dr, "pri_rrp_ME")
                pri_netPrice = Col_dbl(dr, "pri_netPrice")
                pri_netPrice_basis = Col_dbl(dr, "pri_netPrice_basis")
                pri_netPrice_ME = Col_Str(dr, "pri_netPrice_ME")
                des_shorttext1 = Col_Str(dr, "des_shorttext1")
                des_shorttext2 = Col_Str(dr, "des_shorttext2")
                des_productDescr = Col_Str(dr, "des_productDescr")
                des_marketingText = Col_Str(dr, "des_marketingText")
                ' Set last, so a column read that throws partway through leaves NoMatch True even
                ' though earlier fields were already overwritten.
                NoMatch = False
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return Not NoMatch
    End Function

    Public Function Insert() As Boolean
        ' Both statements are built from Cols, so the column list and the values list cannot drift
        ' apart. For MySQL the values read "@IdentNr, @LfKennz, @gtin, …", one named parameter per
        ' column name.
        Dim sqlMy As String = "INSERT INTO `" & TableName & "` (`IdentNr`, `" & String.Join("`, `", Cols) & "`) VALUES (@IdentNr, @" & String.Join(", @", Cols) & ")"
        ' Access gets bare placeholders: Cols has 41 names, and adding IdentNr gives Cols.Length +
        ' 1 = 42 question marks, matching the 42 columns listed before them.
        Dim sqlAcc As String = "INSERT INTO [" & TableName & "] ([IdentNr], [" & String.Join("], [", Cols) & "]) VALUES (" & String.Join(", ", Enumerable.Repeat("?", Cols.Length + 1)) & ")"
        ' True puts IdentNr first among the OleDb parameters, since it leads the column list.
        Return Execute(sqlMy, sqlAcc, True)
    End Function

    Public Function Update() As Boolean
        ' Each column becomes "`col`=@col", for example "`gtin`=@gtin", joined with commas.
        ' IdentNr appears only in the WHERE, so the key is matched but never rewritten.
        Dim sqlMy As String = "UPDATE `" & TableName & "` SET " & String.Join(", ", Cols.Select(Function(c) "`" & c & "`=@" & c)) & " WHERE `IdentNr` = @IdentNr"
        ' The Access text has 41 "[col] = ?" assignments and then one WHERE placeholder, 42 in
        ' total, with the key in the last position.
        Dim sqlAcc As String = "UPDATE [" & TableName & "] SET " & String.Join(", ", Cols.Select(Function(c) "[" & c & "] = ?")) & " WHERE [IdentNr] = ?"
        ' False moves IdentNr behind every other parameter on the OleDb path, so it fills the
        ' WHERE placeholder.
        Return Execute(sqlMy, sqlAcc, False)
    End Function

    ''' <summary>
    ''' Access binds by position: IdentNr comes first for Insert and last (the WHERE) for Update.
    ''' </summary>
    Private Function Execute(sqlMy As String, sqlAcc As String, bKeyFirst As Boolean) As Boolean
        ' ret stays False unless a statement ran without throwing. An Update whose key matches no
        ' row still returns True, because the affected count is not checked.
        Dim ret As Boolean = False
        Try
            If dbSet.IsMySQL Then
                Using conn As MySqlConnection = dbSet.getConnMySQL()
                    If Not IsNothing(conn) Then
                        Using cmd As New MySqlCommand(sqlMy, conn)
                            ' MySQL binds by name, so this one list serves both Insert and Update
                            ' as it stands: every @name in either statement finds its parameter,
                            ' whatever the order.
                            cmd.Parameters.AddWithValue("@IdentNr", c_left(IdentNr, 20))
                            cmd.Parameters.AddWithValue("@LfKennz", c_left(LfKennz, 10))
                            cmd.Parameters.AddWithValue("@gtin", c_left(gtin, 20))
                            cmd.Parameters.AddWithValue("@manufacturerId", c_left(manufacturerId, 50))
                            cmd.Parameters.AddWithValue("@manufacturerIdType", c_left(manufacturerIdType, 20))
                            cmd.Parameters.AddWithValue("@manufacturerPid", c_left(manufacturerPid, 50))
                            cmd.Parameters.AddWithValue("@supplierPid", c_left(supplierPid, 50))
                            ' The package texts go in whole. The short columns go through c_left
                            ' with a width per column, for example 10 for LfKennz, 50 for the id
                            ' columns and 255 for the short descriptions.
                            cmd.Parameters.AddWithValue("@basic", basic)
                            cmd.Parameters.AddWithValue("@additional", additional)
                            cmd.Parameters.AddWithValue("@prices", prices)
                            cmd.Parameters.AddWithValue("@descriptions", descriptions)
                            cmd.Parameters.AddWithValue("@logistics", logistics)
                            cmd.Parameters.AddWithValue("@sparepartlists", sparepartlists)
                            cmd.Parameters.AddWithValue("@pictures", pictures)
                            cmd.Parameters.AddWithValue("@documents", documents)
                            ' The dates are added through CmdPars_AddDate, given the column name
                            ' without "@".
                            CmdPars_AddDate(cmd, "GetTime_basic", GetTime_basic)
                            CmdPars_AddDate(cmd, "GetTime_additional", GetTime_additional)
                            CmdPars_AddDate(cmd, "GetTime_prices", GetTime_prices)
                            CmdPars_AddDate(cmd, "GetTime_descriptions", GetTime_descriptions)
                            CmdPars_AddDate(cmd, "GetTime_logistics", GetTime_logistics)
                            CmdPars_AddDate(cmd, "GetTime_sparepartlists", GetTime_sparepartlists)
                            CmdPars_AddDate(cmd, "GetTime_pictures", GetTime_pictures)
                            CmdPars_AddDate(cmd, "GetTime_documents", GetTime_documents)
                            cmd.Parameters.AddWithValue("@bas_productType", c_left(bas_productType, 255))
                            cmd.Parameters.AddWithValue("@bas_startOfValidity", c_left(bas_startOfValidity, 30))
                            cmd.Parameters.AddWithValue("@bas_productShortDescr", c_left(bas_productShortDescr, 255))
                            cmd.Parameters.AddWithValue("@bas_priceOnDemand", bas_priceOnDemand)
                            cmd.Parameters.AddWithValue("@add_minOrderQuantity", add_minOrderQuantity)
                            cmd.Parameters.AddWithValue("@add_minOrderUnit", c_left(add_minOrderUnit, 20))
                            cmd.Parameters.AddWithValue("@pri_listPrice", pri_listPrice)
                            cmd.Parameters.AddWithValue("@pri_listPrice_basis", pri_listPrice_basis)
                            cmd.Parameters.AddWithValue("@pri_listPrice_ME", c_left(pri_listPrice_ME, 20))
                            cmd.Parameters.AddWithValue("@pri_rrp", pri_rrp)
                            cmd.Parameters.AddWithValue("@pri_rrp_basis", pri_rrp_basis)
                            cmd.Parameters.AddWithValue("@pri_rrp_ME", c_left(pri_rrp_ME, 20))
                            cmd.Parameters.AddWithValue("@pri_netPrice", pri_netPrice)
                            cmd.Parameters.AddWithValue("@pri_netPrice_basis", pri_netPrice_basis)
                            cmd.Parameters.AddWithValue("@pri_netPrice_ME", c_left(pri_netPrice_ME, 20))
                            cmd.Parameters.AddWithValue("@des_shorttext1", c_left(des_shorttext1, 255))
                            cmd.Parameters.AddWithValue("@des_shorttext2", c_left(des_shorttext2, 255))
                            cmd.Parameters.AddWithValue("@des_productDescr", des_productDescr)
                            cmd.Parameters.AddWithValue("@des_marketingText", des_marketingText)
                            ' This inner Try closes a connection left open by a failed Open or
                            ' ExecuteNonQuery before reporting. The outer Catch is left for errors
                            ' in getting the connection or building parameters.
                            Try
                                conn.Open()
                                cmd.ExecuteNonQuery()
                                conn.Close()
                                ret = True
                            Catch ex As Exception
                                If conn.State <> ConnectionState.Closed Then conn.Close()
                                msgError(ex)
                            End Try
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbSet.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand(sqlAcc, conn)
                            ' OleDb binds by Add order, so the sequence below must follow Cols
                            ' exactly, with IdentNr either first (Insert) or last (Update). A name
                            ' added to Cols without a matching Add in the same place here shifts
                            ' every later value into the wrong column.
                            If bKeyFirst Then cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(IdentNr, 20)
                            cmd.Parameters.Add("@LfKennz", OleDb.OleDbType.VarChar).Value = c_left(LfKennz, 10)
                            cmd.Parameters.Add("@gtin", OleDb.OleDbType.VarChar).Value = c_left(gtin, 20)
                            cmd.Parameters.Add("@manufacturerId", OleDb.OleDbType.VarChar).Value = c_left(manufacturerId, 50)
                            cmd.Parameters.Add("@manufacturerIdType", OleDb.OleDbType.VarChar).Value = c_left(manufacturerIdType, 20)
                            cmd.Parameters.Add("@manufacturerPid", OleDb.OleDbType.VarChar).Value = c_left(manufacturerPid, 50)
                            cmd.Parameters.Add("@supplierPid", OleDb.OleDbType.VarChar).Value = c_left(supplierPid, 50)
                            ' LongVarChar carries the package texts, which are not cut to a width.
                            cmd.Parameters.Add("@basic", OleDb.OleDbType.LongVarChar).Value = basic
                            cmd.Parameters.Add("@additional", OleDb.OleDbType.LongVarChar).Value = additional
                            cmd.Parameters.Add("@prices", OleDb.OleDbType.LongVarChar).Value = prices
                            cmd.Parameters.Add("@descriptions", OleDb.OleDbType.LongVarChar).Value = descriptions
                            cmd.Parameters.Add("@logistics", OleDb.OleDbType.LongVarChar).Value = logistics
                            cmd.Parameters.Add("@sparepartlists", OleDb.OleDbType.LongVarChar).Value = sparepartlists
                            cmd.Parameters.Add("@pictures", OleDb.OleDbType.LongVarChar).Value = pictures
                            cmd.Parameters.Add("@documents", OleDb.OleDbType.LongVarChar).Value = documents
                            ' These calls must stay in this spot: in Cols the eight GetTime
                            ' columns follow documents and come before bas_productType.
                            CmdPars_AddDate(cmd, "GetTime_basic", GetTime_basic)
                            CmdPars_AddDate(cmd, "GetTime_additional", GetTime_additional)
                            CmdPars_AddDate(cmd, "GetTime_prices", GetTime_prices)
                            CmdPars_AddDate(cmd, "GetTime_descriptions", GetTime_descriptions)
                            CmdPars_AddDate(cmd, "GetTime_logistics", GetTime_logistics)
                            CmdPars_AddDate(cmd, "GetTime_sparepartlists", GetTime_sparepartlists)
                            CmdPars_AddDate(cmd, "GetTime_pictures", GetTime_pictures)
                            CmdPars_AddDate(cmd, "GetTime_documents", GetTime_documents)
                            cmd.Parameters.Add("@bas_productType", OleDb.OleDbType.VarChar).Value = c_left(bas_productType, 255)
                            cmd.Parameters.Add("@bas_startOfValidity", OleDb.OleDbType.VarChar).Value = c_left(bas_startOfValidity, 30)
                            cmd.Parameters.Add("@bas_productShortDescr", OleDb.OleDbType.VarChar).Value = c_left(bas_productShortDescr, 255)
                            ' Booleans and doubles get explicit OleDb types; only the strings pass
                            ' through c_left.
                            cmd.Parameters.Add("@bas_priceOnDemand", OleDb.OleDbType.Boolean).Value = bas_priceOnDemand
                            cmd.Parameters.Add("@add_minOrderQuantity", OleDb.OleDbType.Double).Value = add_minOrderQuantity
                            cmd.Parameters.Add("@add_minOrderUnit", OleDb.OleDbType.VarChar).Value = c_left(add_minOrderUnit, 20)
                            cmd.Parameters.Add("@pri_listPrice", OleDb.OleDbType.Double).Value = pri_listPrice
                            cmd.Parameters.Add("@pri_listPrice_basis", OleDb.OleDbType.Double).Value = pri_listPrice_basis
                            cmd.Parameters.Add("@pri_listPrice_ME", OleDb.OleDbType.VarChar).Value = c_left(pri_listPrice_ME, 20)
                            cmd.Parameters.Add("@pri_rrp", OleDb.OleDbType.Double).Value = pri_rrp
                            cmd.Parameters.Add("@pri_rrp_basis", OleDb.OleDbType.Double).Value = pri_rrp_basis
                            cmd.Parameters.Add("@pri_rrp_ME", OleDb.OleDbType.VarChar).Value = c_left(pri_rrp_ME, 20)
                            cmd.Parameters.Add("@pri_netPrice", OleDb.OleDbType.Double).Value = pri_netPrice
                            cmd.Parameters.Add("@pri_netPrice_basis", OleDb.OleDbType.Double).Value = pri_netPrice_basis
                            cmd.Parameters.Add("@pri_netPrice_ME", OleDb.OleDbType.VarChar).Value = c_left(pri_netPrice_ME, 20)
                            cmd.Parameters.Add("@des_shorttext1", OleDb.OleDbType.VarChar).Value = c_left(des_shorttext1, 255)
                            cmd.Parameters.Add("@des_shorttext2", OleDb.OleDbType.VarChar).Value = c_left(des_shorttext2, 255)
                            cmd.Parameters.Add("@des_productDescr", OleDb.OleDbType.LongVarChar).Value = des_productDescr
                            cmd.Parameters.Add("@des_marketingText", OleDb.OleDbType.LongVarChar).Value = des_marketingText
                            ' For Update the key goes last and fills the "[IdentNr] = ?" of the
                            ' WHERE. With the 41 values before it, that makes 42 parameters for 42
                            ' placeholders, the same count as Insert.
                            If Not bKeyFirst Then cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = c_left(IdentNr, 20)
                            Try
                                conn.Open()
                                cmd.ExecuteNonQuery()
                                conn.Close()
                                ret = True
                            Catch ex As Exception
                                ' Same clean-up as the MySQL path: close the connection if it is
                                ' still open, report through msgError, and leave ret False.
                                If conn.State <> ConnectionState.Closed Then conn.Close()
                                msgError(ex)
                            End Try
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            ' Reached when getting the connection or building a parameter throws; ret is still
            ' False here.
            msgError(ex)
        End Try
        Return ret
    End Function

End Class
