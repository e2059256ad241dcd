' Subclass of Tab_ArtikelOMD_Base whose constructors pass through, plus a read-only property
' mapping bas_productType to its description via Tab_ArtikelOMD_Types.
Option Explicit On

''' <summary>
''' Derived Class für Instanzierung einer Tabelle mit OMD</summary>
Public Class Tab_ArtikelOMD

    Inherits Tab_ArtikelOMD_Base

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(_IdentNr As String)
        MyBase.New(_IdentNr)
    End Sub

    Public ReadOnly Property ProductTypeBeschreibung As String
        Get
            Dim Ret As String = ""
            ' Any lookup exception is swallowed, so the property returns an empty string instead
            ' of failing.
            Try
                Ret = Tab_ArtikelOMD_Types.getBeschreibung("ProductType", Me.bas_productType)
            Catch ex As Exception
            End Try
            Return Ret
        End Get
    End Property

End Class
