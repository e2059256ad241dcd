''' <summary>
''' Concrete list class whose constructor passes filter and order to Tab_ArtikelBilderList_Base,
''' which loads at once.
''' </summary>
Public Class Tab_ArtikelBilderList
    Inherits Tab_ArtikelBilderList_Base



    Public Sub New(ByVal sFilter As String, Optional ByVal sOrderBy As String = "")
        MyBase.New(sFilter, sOrderBy)

    End Sub


End Class
