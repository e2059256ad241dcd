''' <summary>
''' Forwards the filter and optional sort string (empty by default) unchanged to
''' Tab_ArtikelList_Base.
''' </summary>
Public Class Tab_ArtikelList
    Inherits Tab_ArtikelList_Base

	Public Sub New(sFilter As String, Optional sOrderBy As String = "")
		MyBase.New(sFilter, sOrderBy)

	End Sub

End Class
