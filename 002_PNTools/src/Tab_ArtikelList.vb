Option Explicit On

''' <summary>
''' Auswahl aller Artikelstämme, bei denen in der Textsuche Matches gefunden wurden,
''' wobei man den Orderby-String im Constructor definieren darf</summary>
Public Class Tab_ArtikelList

    Inherits Tab_ArtikelList_Base

    ''' <summary>
    ''' sFilter and sOrderBy go to the base unchanged; sOrderBy defaults to an empty string.
    ''' </summary>
    Public Sub New(sFilter As String, Optional sOrderBy As String = "")
        MyBase.New(sFilter, sOrderBy)
    End Sub

End Class
