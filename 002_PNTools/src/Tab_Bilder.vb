''' <summary>
''' Tab_Bilder imports an image file into the image store and computes where stored images live on
''' disk. Import gives the file a new GUID name, copies the original unchanged, writes a reduced
''' JPEG next to it and inserts a row. It then reads that row back by name to learn its ID.
''' ImagePath gives the root folder under dbMaterial.PathMDB. SubPath creates and returns a relative
''' per-day folder, so images imported on the same day share one folder.
''' </summary>
Public Class Tab_Bilder
    Inherits PN_Tools.Tab_Bilder_Base

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(_ID As Integer)
        MyBase.New(_ID)
    End Sub
#Region "static Function"
    ''' <summary>
    ''' Kopiert ein Bild mit QFilename nach Pictures
    ''' </summary>
    ''' <param name="sQFilename">String</param>
    ''' <returns>Int32</returns>
    Public Shared Function Import(sQFilename As String, sBildnameUser As String, sGrp As String, sBeschreibung As String) As Integer
        ' Stays 0 when the copy fails, when no row is found after Insert, or when any step throws,
        ' so 0 means the import did not complete.
        Dim iR As Integer = 0

        Try

            Dim qB = New Tab_Bilder()
            ' The GUID becomes the stored file name, while sBildnameUser keeps the caller's label
            ' separately.
            Dim sNewBildname As String = modAf.GUID_Create()

            qB.BildName = sNewBildname
            qB.BildType = modAf.File_GetExt(sQFilename)
            ' The original is kept as <GUID>_Orig.<source extension> beside the reduced copy.
            Dim sZ As String = qB.ImagePath & qB.SubPath & qB.BildName & "_Orig." & qB.BildType


            If modAf.File_Copy(sQFilename, sZ) Then

                'Verkleinern und nach Bilder kopieren
                sZ = qB.ImagePath & qB.SubPath & qB.BildName & ".jpg"
                ' The reduced copy is made from the source file, not from the _Orig copy, and is
                ' always saved as .jpg.
                Cmd09_BMP.BMP_FileVerkleinern(sQFilename, sZ, 640)

                qB.BildNameUser = sBildnameUser
                qB.BildGrp = sGrp
                qB.Beschreibung = sBeschreibung

                ' BildPfad is stored relative to ImagePath, so rows stay valid if the root folder
                ' moves.
                qB.BildPfad = qB.SubPath & qB.BildName & ".jpg"
                qB.Size = modAf.File_getSize_KB(sZ)

                qB.Insert()


                ' Insert returns no ID here, so the row is looked up again by its unique GUID
                ' name.
                Dim sName As String = qB.BildName
                qB = New Tab_Bilder()
                qB.ReadByFilter("Bildname = '" & sName & "'", "")
                If Not qB.NoMatch Then
                    iR = qB.ID
                End If


            End If


        Catch ex As Exception

        End Try

        Return iR

    End Function
#End Region


    ''' <summary>
    ''' Liefert das Grundverzeichnis eines Bildes
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property ImagePath As String
        Get
            Dim sR As String = ""

            Try
                sR = dbMaterial.PathMDB & "Bilder\"
            Catch ex As Exception

            End Try

            Return sR

        End Get
    End Property
    ''' <summary>
    ''' Liefert das Unterverzeichnis nach Datum
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property SubPath As String
        Get
            Dim sR As String = ""
            Try

                Dim sP As String = ImagePath
                sR = CStr(modAf.Path_Create(sP))
                ' Each folder level is created in turn: root, then Bild plus the four-digit year,
                ' then MM-dd.
                sP = sP & "Bild" & Format(DateTime.Today, "yyyy") & "\"
                sR = CStr(modAf.Path_Create(sP))
                sP = sP & Format(DateTime.Today, "MM") & "-" & Format(DateTime.Today, "dd") & "\"
                sR = CStr(modAf.Path_Create(sP))

                ' Only the relative part is returned, for example Bild plus the year, then "\",
                ' then MM-dd and "\".
                Dim sSub As String = "Bild" & Format(DateTime.Today, "yyyy") & "\"
                sSub = sSub & Format(DateTime.Today, "MM") & "-" & Format(DateTime.Today, "dd") & "\"

                sR = sSub

            Catch ex As Exception

            End Try

            Return sR
        End Get
    End Property
End Class
