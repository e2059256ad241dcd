''' <summary>
''' Packaging unit of an article's OMD data; adds the delete by article and the type description.
''' </summary>
Public Class Tab_ArtikelOMDPackagingUnit
    Inherits Tab_ArtikelOMDPackagingUnit_Base

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Description of the packaging type code from ArtikelOMD_Types ("" when none).
    ''' </summary>
    Public ReadOnly Property packagingTypeBeschreibung As String
        Get
            Return Tab_ArtikelOMD_Types.getBeschreibung("PackagingType", packagingType)
        End Get
    End Property

    ''' <summary>
    ''' Removes all packaging unit rows of the article.
    ''' </summary>
    Public Function deleteByIdentNr(sIdentNr As String) As Boolean
        Return Table_DeleteByIdentNr(dbSet, TableName, sIdentNr)
    End Function
End Class
