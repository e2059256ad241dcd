''' <summary>
''' Concrete record class; both constructors only forward to Tab_ArtikelBilder_Base.
''' </summary>
Public Class Tab_ArtikelBilder
    Inherits Tab_ArtikelBilder_Base

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal _ID As Int32)
        MyBase.New(_ID)
    End Sub

End Class
