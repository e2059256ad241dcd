''' <summary>
''' Passes both constructors, parameterless and _IdentNr, straight to Tab_Artikel_Base without
''' adding anything.
''' </summary>
Public Class Tab_Artikel
    Inherits Tab_Artikel_Base

	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(_IdentNr As String)
		MyBase.New(_IdentNr)
	End Sub


End Class
