Imports MySql.Data.MySqlClient
Imports System.Data.OleDb

''' <summary>
''' One database group (ADRESSEN, MATERIAL, SET, ...): in MySQL mode the database named as the
''' group in lower case, else the group's .mdb file in its folder. The connections are returned
''' unopened; the caller opens and disposes them.
''' </summary>
Public Class DB
    Public Property DBGrp As String

    Sub New(ByVal sDBGrp As String)
        DBGrp = sDBGrp
    End Sub

    Public ReadOnly Property IsMySQL As Boolean
        Get
            Return cIniFile.SQLServerAktiviert
        End Get
    End Property

    ''' <summary>Folder that holds the group's data (ends with a separator).</summary>
    Public ReadOnly Property PathMDB As String
        Get
            If IsMySQL Then Return cIniFile.Datenpfad
            Select Case DBGrp
                Case "ADRESSEN" : Return cIniFile.PathAdressenMDB
                Case "BESTELL" : Return cIniFile.PathBestellMDB
                Case "HWINI" : Return cIniFile.ProgrammPfad
                Case Else : Return cIniFile.Datenpfad
            End Select
        End Get
    End Property

    Public Function getConnMySQL() As MySqlConnection
        Return GetNewConnectionMySQL(LCase(DBGrp))
    End Function

    Public Function getConnOleDB() As OleDbConnection
        getConnOleDB = Nothing
        Try
            getConnOleDB = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PathMDB & StrConv(DBGrp, VbStrConv.ProperCase) & ".mdb")
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
End Class
