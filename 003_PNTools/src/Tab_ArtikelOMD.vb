' Extends Tab_ArtikelOMD_Base with a read-only text lookup for bas_productType and forwards both
' constructors unchanged.
Imports PN_Tools.Tab_ArtikelOMD_Types

''' <summary>
''' Artikel aus OMD
''' </summary>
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
			' Any exception from getBeschreibung is swallowed, so the property returns an empty
			' string instead of throwing.
			Try
				Ret = getBeschreibung("ProductType", bas_productType)
			Catch ex As Exception
			End Try
			Return Ret
		End Get
	End Property

End Class
