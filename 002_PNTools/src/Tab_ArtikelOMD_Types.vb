Public Class Tab_ArtikelOMD_Types
    Inherits Tab_ArtikelOMD_Types_Base

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal _ID As Int32)
        MyBase.New(_ID)
    End Sub

    ''' <summary>
    ''' Returns an empty string when no row matches or the lookup throws.
    ''' </summary>
    Public Shared Function getBeschreibung(ByVal sTypeName As String, ByVal sCode As String) As String
        Dim sR As String = ""
        Try
            Dim oType As New Tab_ArtikelOMD_Types
            ' Both values go in as parameters, so no character of them can end the condition.
            oType.ReadByFilter("TypeName = ? and Code = ?", "", sTypeName, sCode)
            If oType.NoMatch = False Then
                sR = oType.Beschreibung
            End If
        Catch ex As Exception
        End Try
        Return sR
    End Function

End Class
