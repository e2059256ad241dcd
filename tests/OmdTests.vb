''' <summary>
''' Runs the OMD jobs against a local server and checks what they store through direct SQL. Arrange
''' seeds three supplier rows, the ini credentials and the price defaults, and removes the article
''' and OMD rows of one IdentNr, so each test starts clean under its own IdentNr. Counts packs five
''' counts into one digit string in the order OMD record, pictures, documents, packaging units,
''' articles, so "12121" means one record, two pictures, one document, two packaging units and one
''' article. The picture and document tests first run OMD_GetByArtikelNr, because the GUID they
''' download comes from the rows that call writes.
''' </summary>
Public Class OmdTests
    ''' <summary>
    ''' All package names. The picture and document tests each ask for a single package.
    ''' </summary>
    Private Const PKG As String = "basic,additional,prices,descriptions,logistics,pictures,documents"

    ' Suppliers on the stand-in OMD server: 901 logs in with the ini user/password as client, 902
    ' (GC-Gruppe) with the client id/secret of its row plus the ini user/password, 903 has no OMD
    ' support. sGcSecret is the client secret stored for 902. Rows of sIdentNr are removed.
    Private Sub Arrange(sIdentNr As String, Optional sGcSecret As String = "gc-secret")
        ' One key encrypts both the client id and secret in the LF rows and the ini passwords.
        Const KriptKey As String = "<KRIPT_KEY>"
        Dim sUrl = "http://127.0.0.1:8091"
        ' REPLACE overwrites rows with the same key, so repeated runs don't fail on duplicates.
        ' Only 902 gets a group, client id and secret, while @p0 and @p1 serve all three rows.
        SqlExec("adressen", "REPLACE INTO LF (LFNr, Kennzeichen, KundenNr, OMD_Support, OMD_Url, OMD_UrlToken, OMD_LFGrp, OMD_Client_ID, OMD_Client_Secret) VALUES " &
                "(901, 'PN', 'K901', 1, @p0, @p1, '', '', ''), (902, 'GC', 'K902', 1, @p0, @p1, 'GC-Gruppe', @p2, @p3), (903, 'NO', '', 0, @p0, @p1, '', '', '')",
                sUrl, sUrl & "/token", modAf.str_Verschluesseln("gc-client", KriptKey), modAf.str_Verschluesseln(sGcSecret, KriptKey))
        ' Ini user names and passwords are keyed by supplier number, and 903 gets none.
        WriteIni("[OMD]" & vbLf & "901_Benutzer=pntest" & vbLf & "901_Passwort=" & modAf.str_Verschluesseln("omd-secret", KriptKey) & vbLf &
                 "902_Benutzer=gcuser" & vbLf & "902_Passwort=" & modAf.str_Verschluesseln("gcpass", KriptKey) & vbLf)
        ' NettoZuschlag 20 and MwSt2 19 drive the sales prices checked in the first test.
        SqlExec("hwini", "REPLACE INTO StdrdWerte (Feld, Wert) VALUES ('NettoZuschlag', '20'), ('MwSt2', '19')")
        SqlExec("material", "DELETE FROM Artikel WHERE IdentNr = @p0", sIdentNr)
        For Each t In {"ArtikelOMD", "ArtikelOMDPictures", "ArtikelOMDDocuments", "ArtikelOMDPackagingUnit"}
            SqlExec("set", "DELETE FROM " & t & " WHERE IdentNr = @p0", sIdentNr)
        Next
    End Sub

    Private Function Value(sDb As String, sSql As String, ParamArray values() As Object) As String
        Return CStr(SqlScalar(sDb, sSql, values))
    End Function

    ' Counts of the OMD record, pictures, documents, packaging units and articles of sIdentNr.
    Private Function Counts(sIdentNr As String) As String
        ' Each subquery adds one digit only while a count stays below ten. The articles live in
        ' the material database, hence the qualified table name.
        Return Value("set", "SELECT CONCAT((SELECT COUNT(*) FROM ArtikelOMD WHERE IdentNr = @p0), (SELECT COUNT(*) FROM ArtikelOMDPictures WHERE IdentNr = @p0), " &
                     "(SELECT COUNT(*) FROM ArtikelOMDDocuments WHERE IdentNr = @p0), (SELECT COUNT(*) FROM ArtikelOMDPackagingUnit WHERE IdentNr = @p0), " &
                     "(SELECT COUNT(*) FROM material.Artikel WHERE IdentNr = @p0))", sIdentNr)
    End Function

    Private Function ArtikelRow(sIdentNr As String) As String
        ' CONCAT_WS joins the columns with | and skips NULL columns, so a missing value shortens
        ' the string instead of leaving an empty slot.
        Return Value("material", "SELECT CONCAT_WS('|', LfKennz, ArtikelNr, Grp, Kurztext1, Kurztext2, BruttoPreis, NettoPreis, Rabatt, EK, Aufschlag, VK2, VKInclMwSt, KzKasse) " &
                     "FROM Artikel WHERE IdentNr = @p0", sIdentNr)
    End Function

    <Fact>
    Public Sub GetByArtikelNr_StoresAndUpdates()
        Arrange("OMDT1")
        Dim sXml = BaseDir & "Temp/omd_t1.xml"
        ' Supplier 902 goes through the client-secret login. The job writes the XML to sXml and a
        ' JSON file with the same base name beside it.
        Dim r = RunJob("OMD", "OMD_GetByArtikelNr", "902", "OMDT1", "PN-4711", PKG, sXml)
        Assert.Equal({"True", ""}, {r(5), r(6)})
        Assert.Contains("<supplierPid>PN-4711</supplierPid>", File.ReadAllText(sXml))
        Assert.Contains("""netPrice""", File.ReadAllText(BaseDir & "Temp/omd_t1.json"))
        Assert.Equal("12121", Counts("OMDT1"))
        ' The document row joins to the OMD record by IdentNr. The code GC is supplier 902's
        ' Kennzeichen.
        Assert.Equal("GC|PN-4711|150|4012345000017|Datenblatt", Value("set", "SELECT CONCAT_WS('|', o.LfKennz, o.supplierPid, o.pri_netPrice, o.gtin, d.description) " &
                     "FROM ArtikelOMD o JOIN ArtikelOMDDocuments d ON d.IdentNr = o.IdentNr WHERE o.IdentNr = 'OMDT1'"))
        ' Gross 200 less 25 percent gives net 150, which is also the purchase price. Adding the 20
        ' percent default markup gives 180, and 180 x 1.19 = 214.2 with VAT.
        Assert.Equal("GC|PN-4711|OMD|Waschtischarmatur|Einhebel verchromt|200|150|25|150|20|180|214.2|1", ArtikelRow("OMDT1"))

        ' The second call updates the same rows; the existing article keeps its markup.
        SqlExec("material", "UPDATE Artikel SET Aufschlag = 10, Kurztext1 = 'eigen' WHERE IdentNr = 'OMDT1'")
        ' Zeroing the stored net price shows that the second call rewrites the OMD record.
        ' Meanwhile the article's own Kurztext1 and markup 10 must survive.
        SqlExec("set", "UPDATE ArtikelOMD SET pri_netPrice = 0 WHERE IdentNr = 'OMDT1'")
        r = RunJob("OMD", "OMD_GetByArtikelNr", "902", "OMDT1", "PN-4711", PKG, sXml)
        Assert.Equal("True", r(5))
        Assert.Equal("12121", Counts("OMDT1"))
        Assert.Equal("150", Value("set", "SELECT pri_netPrice FROM ArtikelOMD WHERE IdentNr = 'OMDT1'"))
        ' With markup 10 the price becomes 150 x 1.1 = 165, and 165 x 1.19 = 196.35.
        Assert.Equal("GC|PN-4711|OMD|eigen|Einhebel verchromt|200|150|25|150|10|165|196.35|1", ArtikelRow("OMDT1"))
    End Sub

    <Fact>
    Public Sub GetPicture_ImportsAndLinks()
        Arrange("OMDT2")
        ' Supplier 901 logs in with the ini user and password. Only pictures are fetched, so that
        ' picture rows exist to take a GUID from.
        RunJob("OMD", "OMD_GetByArtikelNr", "901", "OMDT2", "PN-4711", "pictures", BaseDir & "Temp/omd_t2.xml")
        Dim sGuid = Value("set", "SELECT GUID FROM ArtikelOMDPictures WHERE IdentNr = 'OMDT2' AND filename = 'PN-4711_1.jpg'")
        Dim r = RunJob("OMD", "OMD_GetPicture", "901", sGuid)
        Assert.Equal("True", r(5))
        ' The download fills BildID with the ID of a Bilder row. That row's path is relative to
        ' the Bilder folder and uses backslashes, hence the Replace below.
        Dim iBild = CInt(Value("set", "SELECT BildID FROM ArtikelOMDPictures WHERE GUID = @p0", sGuid))
        Assert.True(iBild > 0)
        Dim sPfad = Value("material", "SELECT BildPfad FROM Bilder WHERE ID = @p0", iBild)
        Assert.EndsWith(".jpg", sPfad)
        Assert.True(File.Exists(DataDir & "Bilder/" & sPfad.Replace("\", "/")))
        ' Exactly one link row ties the picture to the article.
        Assert.Equal("1", Value("material", "SELECT COUNT(*) FROM ArtikelBilder WHERE IdentNr = 'OMDT2' AND BildID = @p0", iBild))
        ' a second download keeps the picture and its link
        Assert.Equal("True", RunJob("OMD", "OMD_GetPicture", "901", sGuid)(5))
        Assert.Equal(iBild.ToString(), Value("set", "SELECT BildID FROM ArtikelOMDPictures WHERE GUID = @p0", sGuid))
    End Sub

    <Fact>
    Public Sub GetDocument_Records()
        Arrange("OMDT3")
        RunJob("OMD", "OMD_GetByArtikelNr", "901", "OMDT3", "PN-4711", "documents", BaseDir & "Temp/omd_t3.xml")
        Dim sGuid = Value("set", "SELECT GUID FROM ArtikelOMDDocuments WHERE IdentNr = 'OMDT3'")
        Dim r = RunJob("OMD", "OMD_GetDocument", "901", sGuid)
        Assert.Equal("True", r(5))
        ' DateiNr points at a DokumentDateien row carrying the article and the document
        ' description as its index.
        Dim iDatei = CInt(Value("set", "SELECT DateiNr FROM ArtikelOMDDocuments WHERE GUID = @p0", sGuid))
        Assert.Equal("OMDT3|Datenblatt", Value("material", "SELECT CONCAT_WS('|', IdentNr, DokIndex) FROM DokumentDateien WHERE ID = @p0", iDatei))
        ' A repeated download must reuse that row, so DateiNr stays the same.
        Assert.Equal("True", RunJob("OMD", "OMD_GetDocument", "901", sGuid)(5))
        Assert.Equal(iDatei.ToString(), Value("set", "SELECT DateiNr FROM ArtikelOMDDocuments WHERE GUID = @p0", sGuid))
    End Sub

    <Fact>
    Public Sub NoSupport_WrongSecret_ChangeNothing()
        ' The secret stored for 902 is wrong, so its token request is refused.
        Arrange("OMDT4", "wrong")
        Dim r = RunJob("OMD", "OMD_GetByArtikelNr", "903", "OMDT4", "PN-4711", PKG, BaseDir & "Temp/omd_t4.xml")
        ' 903 has OMD_Support 0, so the job answers False with an empty message and stores
        ' nothing.
        Assert.Equal({"False", ""}, {r(5), r(6)})
        Assert.Equal("00000", Counts("OMDT4"))

        ' An existing article must stay untouched when the login fails, and the count 00001 is
        ' that article alone.
        SqlExec("material", "INSERT INTO Artikel (IdentNr, ArtikelNr, Kurztext1, NettoPreis, VK2) VALUES ('OMDT4', 'PN-4711', 'alt', 99, 120)")
        r = RunJob("OMD", "OMD_GetByArtikelNr", "902", "OMDT4", "PN-4711", PKG, BaseDir & "Temp/omd_t4.xml")
        Assert.Equal("False", r(5))
        Assert.StartsWith("GetToken 401", r(6))
        Assert.Equal("00001", Counts("OMDT4"))
        Assert.Equal("PN-4711|alt|99|120", Value("material", "SELECT CONCAT_WS('|', ArtikelNr, Kurztext1, NettoPreis, VK2) FROM Artikel WHERE IdentNr = 'OMDT4'"))
        ' No XML file is written when the token request fails.
        Assert.False(File.Exists(BaseDir & "Temp/omd_t4.xml"))
    End Sub
End Class
