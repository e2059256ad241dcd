Imports System.Xml.Linq

Public Class SepaTests
    Private Const IBAN1 As String = "DE89370400440532013000" ' 98 - (370400440532013000 & "131400") mod 97 = 89
    ''' <summary>
    ''' The account of the first position in both output tests.
    ''' </summary>
    Private Const IBAN2 As String = "DE70500105171234567890"

    <Fact>
    Public Sub GetIBAN_GetBankBic()
        ' The response holds the IBAN in field 2 and the bank's BIC in field 3. An unknown bank
        ' code answers Error in both lookups.
        Dim r = RunJob("SEPA", "SEPA_GetIBAN", "", "37040044", "532013000", "0")
        Assert.Equal({"OK", IBAN1, "COBADEFFXXX"}, {r(0), r(2), r(3)})
        Assert.Equal("Error", RunJob("SEPA", "SEPA_GetIBAN", "", "99999999", "532013000", "0")(0))
        ' Field 2 holds the bank name and field 3 the BIC.
        r = RunJob("SEPA", "SEPA_GetBankBic", "", "43060967")
        Assert.Equal({"OK", "GLS Gemeinschaftsbank", "GENODEM1GLS"}, {r(0), r(2), r(3)})
        Assert.Equal("Error", RunJob("SEPA", "SEPA_GetBankBic", "", "99999999")(0))
    End Sub

    ' Inserts a header of the given Art with positions (name, amount, IBAN), runs SEPA_Ausgeben and
    ' returns the response; id gets the header's ID.
    Private Function Ausgeben(iArt As Integer, sFile As String, ByRef id As Integer, ParamArray pos As Object()()) As String()
        ' IBAN1 is stored with a trailing NUL character, yet the debtor account in the XML must
        ' equal IBAN1 without it.
        SqlExec("bestell", "INSERT INTO LfZahlAuftragSepa (Art, AG_Name_1, AG_Name_2, AG_IBAN, AG_BIC, PmtInfId, DatAusfuehrung, CdtrId, LcCode, SeqType) " &
                "VALUES (@p0, 'Sanitär Muster', 'GmbH', @p1, 'COBADEFFXXX', 'PN-4711', '2025-03-14', 'DE98ZZZ09999999999', 'CORE', 'FRST')", iArt, IBAN1 & Chr(0))
        ' MAX(ID) takes the header just inserted, as long as nothing else inserts in between.
        id = CInt(SqlScalar("bestell", "SELECT MAX(ID) FROM LfZahlAuftragSepa"))
        For Each p In pos
            ' PmtId and Name both take the position's name. Success starts at -1 and keeps that
            ' value for a position the job never reaches.
            SqlExec("bestell", "INSERT INTO LfZahlAuftragSepaPos (ParentID, PmtId, Name, Betrag_EUR, PmtIBAN, VZ, MndtId, MndtDt, Success) " &
                    "VALUES (@p0, @p1, @p1, @p2, @p3, 'Rechnung', 'M-1', '2024-01-02', -1)", id, p(0), p(1), p(2))
        Next
        Return RunJob("SEPA", "SEPA_Ausgeben", "", id.ToString(), "0", BaseDir, sFile, sFile & ".html")
    End Function

    ' StatusInfo|Success of the header's positions, ";" between them
    Private Function PosStates(id As Integer) As String
        Return SqlScalar("bestell", "SELECT GROUP_CONCAT(CONCAT(StatusInfo, '|', Success) ORDER BY ID SEPARATOR ';') FROM LfZahlAuftragSepaPos WHERE ParentID = @p0", id).ToString()
    End Function

    <Fact>
    Public Sub Ausgeben_Ueberweisung()
        Dim id As Integer
        ' Art 1 gives a credit transfer (pain.001), with the header's account as debtor.
        Dim r = Ausgeben(1, "ueb.xml", id, {"Meier", 1234.5, IBAN2}, {"Schulze", 10.05, IBAN1})
        Assert.Equal({"OK", "", "0"}, {r(0), r(1), r(3)})
        Dim doc = XDocument.Load(BaseDir & "ueb.xml")
        Dim ns = doc.Root.Name.Namespace
        Assert.Equal("urn:iso:std:iso:20022:tech:xsd:pain.001.001.03", ns.NamespaceName)
        Assert.Equal({"Meier 1234.50 " & IBAN2, "Schulze 10.05 " & IBAN1},
                     doc.Descendants(ns + "CdtTrfTxInf").Select(Function(t) t.Element(ns + "Cdtr").Value & " " & t.Descendants(ns + "InstdAmt").First().Value & " " & t.Element(ns + "CdtrAcct").Value))
        Assert.Equal(IBAN1, doc.Descendants(ns + "DbtrAcct").First().Value)
        ' The control sum adds the amounts: 1234.50 + 10.05 = 1244.55. The HTML shows it in German
        ' notation as 1.244,55.
        Assert.Equal("1244.55", doc.Descendants(ns + "CtrlSum").First().Value)
        Dim html = File.ReadAllText(BaseDir & "ueb.xml.html")
        Assert.True(html.Contains("Meier") And html.Contains("Schulze") And html.Contains("1.244,55"))
        ' Every position ends with status erfolgreich and Success 0.
        Assert.Equal("erfolgreich|0;erfolgreich|0", PosStates(id))
    End Sub

    <Fact>
    Public Sub Ausgeben_BadIban_StopsLoop()
        Dim id As Integer
        ' Art 2 gives a direct debit (pain.008). The middle IBAN has check digits 00, which no
        ' valid IBAN has. So the first position is written, the bad one gets status 20 and Success
        ' 99, and the third keeps -1 and stays out of the file.
        Dim r = Ausgeben(2, "las.xml", id, {"Meier", 5, IBAN2}, {"Falsch", 6, "DE00370400440532013000"}, {"Schulze", 7, IBAN1})
        Assert.Equal({"Error", "20"}, {r(0), r(1)})
        Assert.Equal("erfolgreich|0;20|99;|-1", PosStates(id))
        Dim doc = XDocument.Load(BaseDir & "las.xml")
        Dim ns = doc.Root.Name.Namespace
        Assert.Equal("urn:iso:std:iso:20022:tech:xsd:pain.008.001.02", ns.NamespaceName)
        Assert.Equal({"Meier"}, doc.Descendants(ns + "DrctDbtTxInf").Select(Function(t) t.Element(ns + "Dbtr").Value))
    End Sub
End Class
