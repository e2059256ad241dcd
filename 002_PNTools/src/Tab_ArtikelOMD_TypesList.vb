''' <summary>
''' Concrete list class whose constructor only passes filter and order on to
''' Tab_ArtikelOMD_TypesList_Base.
''' </summary>
Public Class Tab_ArtikelOMD_TypesList
    Inherits Tab_ArtikelOMD_TypesList_Base



    Public Sub New(ByVal sFilter As String, Optional ByVal sOrderBy As String = "")
        MyBase.New(sFilter, sOrderBy)

    End Sub


End Class
