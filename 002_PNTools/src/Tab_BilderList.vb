''' <summary>
''' Passes the filter and sort order to the base list loader.
''' </summary>
Public Class Tab_BilderList
    Inherits PN_Tools.Tab_BilderList_Base

    Public Sub New(sFilter As String, Optional sOrderBy As String = "")
        MyBase.New(sFilter, sOrderBy)
    End Sub

End Class
