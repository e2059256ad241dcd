' Subclass of Tab_Artikel_Base whose constructors pass through unchanged, optionally with an
' IdentNr.
Option Explicit On


Public Class Tab_Artikel

    Inherits Tab_Artikel_Base

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(_IdentNr As String)
        MyBase.New(_IdentNr)
    End Sub

End Class
