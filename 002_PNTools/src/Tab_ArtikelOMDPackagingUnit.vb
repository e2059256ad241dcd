Imports MySql.Data.MySqlClient

''' <summary>
''' Packaging unit of an article's OMD data; adds the delete by article and the type description.
''' </summary>
Public Class Tab_ArtikelOMDPackagingUnit
    Inherits Tab_ArtikelOMDPackagingUnit_Base

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Description of the packaging type code from ArtikelOMD_Types ("" when none).
    ''' </summary>
    Public ReadOnly Property packagingTypeBeschreibung As String
        Get
            Return Tab_ArtikelOMD_Types.getBeschreibung("PackagingType", packagingType)
        End Get
    End Property

    ''' <summary>
    ''' Removes all packaging unit rows of the article.
    ''' </summary>
    Public Function deleteByIdentNr(sIdentNr As String) As Boolean
        Dim sFunc As String = "Function Tab_ArtikelOMDPackagingUnit.deleteByIdentNr " & sIdentNr
        Dim ret As Boolean = False
        Try
            If dbSet.IsMySQL Then
                Using conn As MySqlConnection = dbSet.getConnMySQL()
                    If Not IsNothing(conn) Then
                        Using cmd As New MySqlCommand("DELETE FROM " & TableName & " WHERE `IdentNr` = @IdentNr", conn)
                            cmd.Parameters.AddWithValue("@IdentNr", sIdentNr)
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        End Using
                    End If
                End Using
            Else
                Using conn As OleDb.OleDbConnection = dbSet.getConnOleDB()
                    If Not IsNothing(conn) Then
                        Using cmd As New OleDb.OleDbCommand("DELETE FROM " & TableName & " WHERE [IdentNr] = ?", conn)
                            cmd.Parameters.Add("@IdentNr", OleDb.OleDbType.VarChar).Value = sIdentNr
                            conn.Open()
                            cmd.ExecuteNonQuery()
                            conn.Close()
                            ret = True
                        End Using
                    End If
                End Using
            End If
        Catch ex As Exception
            msgError(ex)
        End Try
        Return ret
    End Function
End Class
