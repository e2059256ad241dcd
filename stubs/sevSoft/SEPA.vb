' Stand-in for sevSoft's DTA library (class SEPA): writes the SEPA XML file (ISO 20022) and the
' HTML cover sheet (Begleitzettel) that Cmd01_SEPA asks for.
' Art: 1 = credit transfer (pain.001.001.03), 2 = direct debit (pain.008.001.02).
' ErrCode: 0 OK, 10 file can't be written, 11 unknown Art / FileInit missing, 20 IBAN fails its check.
Imports System.Globalization
Imports IbanNet

Namespace Global.sevSoft.DTA

    Public Class SEPA
        Public Property ErrCode As Integer

        Private Class Rec
            Public PmtId, Name, IBAN, BIC, VZ, MndtId As String
            Public Betrag As Decimal
            Public MndtDt As Date
        End Class

        Private sFile As String = ""
        Private iArt As Integer
        Private sName, sIBAN, sBIC, sPmtInfId, sCdtrId, sLcCode, sSeqType As String
        Private dAusf As Date
        Private ReadOnly recs As New List(Of Rec)
        Private ns As XNamespace

        Public Function CreateFile(sPath As String) As Boolean
            Try
                IO.File.WriteAllText(sPath, "")
                sFile = sPath : ErrCode = 0
                Return True
            Catch ex As Exception
                ErrCode = 10
                Return False
            End Try
        End Function

        Public Function FileInit(Art As Integer, Name1 As String, Name2 As String, IBAN As String, BIC As String, PmtInfId As String,
                                 DatAusfuehrung As Date, CdtrId As String, LcCode As String, SeqType As String) As Boolean
            If Art <> 1 And Art <> 2 Then ErrCode = 11 : Return False
            iArt = Art
            ns = If(Art = 1, "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03", "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02")
            sName = Left(Trim(Name1 & " " & Name2), 70)
            sIBAN = IBAN : sBIC = BIC : sPmtInfId = PmtInfId : dAusf = DatAusfuehrung
            sCdtrId = CdtrId : sLcCode = LcCode : sSeqType = SeqType
            recs.Clear()
            ErrCode = 0
            Return True
        End Function

        Public Function FileAddRec(PmtId As String, Betrag As Decimal, Name As String, IBAN As String, BIC As String, VZ As String,
                                   MndtId As String, MndtDt As Date) As Boolean
            If iArt = 0 Then ErrCode = 11 : Return False
            If Not New IbanValidator().Validate(IBAN).IsValid Then ErrCode = 20 : Return False
            recs.Add(New Rec With {.PmtId = PmtId, .Betrag = Math.Round(Betrag, 2), .Name = Left(Name, 70), .IBAN = IBAN, .BIC = BIC,
                                   .VZ = Left(VZ, 140), .MndtId = MndtId, .MndtDt = MndtDt})
            ErrCode = 0
            Return True
        End Function

        Public Function FileEnd() As Boolean
            If iArt = 0 Then ErrCode = 11 : Return False
            Dim iv = CultureInfo.InvariantCulture
            Dim sum = recs.Sum(Function(r) r.Betrag).ToString("0.00", iv)
            Dim dd = iArt = 2
            Dim pmt = E("PmtInf", E("PmtInfId", sPmtInfId), E("PmtMtd", If(dd, "DD", "TRF")), E("NbOfTxs", recs.Count), E("CtrlSum", sum),
                        E("PmtTpInf", E("SvcLvl", E("Cd", "SEPA")), If(dd, E("LclInstrm", E("Cd", sLcCode)), Nothing), If(dd, E("SeqTp", sSeqType), Nothing)),
                        E(If(dd, "ReqdColltnDt", "ReqdExctnDt"), dAusf.ToString("yyyy-MM-dd")),
                        E(If(dd, "Cdtr", "Dbtr"), E("Nm", sName)), E(If(dd, "CdtrAcct", "DbtrAcct"), E("Id", E("IBAN", sIBAN))),
                        E(If(dd, "CdtrAgt", "DbtrAgt"), Agt(sBIC)), E("ChrgBr", "SLEV"),
                        If(dd, E("CdtrSchmeId", E("Id", E("PrvtId", E("Othr", E("Id", sCdtrId), E("SchmeNm", E("Prtry", "SEPA")))))), Nothing))
            For Each r In recs
                Dim amt = r.Betrag.ToString("0.00", iv)
                If dd Then
                    pmt.Add(E("DrctDbtTxInf", E("PmtId", E("EndToEndId", r.PmtId)), New XElement(ns + "InstdAmt", New XAttribute("Ccy", "EUR"), amt),
                              E("DrctDbtTx", E("MndtRltdInf", E("MndtId", r.MndtId), E("DtOfSgntr", r.MndtDt.ToString("yyyy-MM-dd")))),
                              E("DbtrAgt", Agt(r.BIC)), E("Dbtr", E("Nm", r.Name)), E("DbtrAcct", E("Id", E("IBAN", r.IBAN))), E("RmtInf", E("Ustrd", r.VZ))))
                Else
                    pmt.Add(E("CdtTrfTxInf", E("PmtId", E("EndToEndId", r.PmtId)), E("Amt", New XElement(ns + "InstdAmt", New XAttribute("Ccy", "EUR"), amt)),
                              E("CdtrAgt", Agt(r.BIC)), E("Cdtr", E("Nm", r.Name)), E("CdtrAcct", E("Id", E("IBAN", r.IBAN))), E("RmtInf", E("Ustrd", r.VZ))))
                End If
            Next
            Dim doc = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing),
                E("Document", E(If(dd, "CstmrDrctDbtInitn", "CstmrCdtTrfInitn"),
                    E("GrpHdr", E("MsgId", sPmtInfId), E("CreDtTm", Now.ToString("yyyy-MM-ddTHH:mm:ss")), E("NbOfTxs", recs.Count), E("CtrlSum", sum),
                      E("InitgPty", E("Nm", sName))), pmt)))
            Try
                doc.Save(sFile)
                Return True
            Catch ex As Exception
                ErrCode = 10
                Return False
            End Try
        End Function

        Public Function ExportHTML(sPath As String) As Boolean
            If iArt = 0 Then ErrCode = 11 : Return False
            Dim de = CultureInfo.GetCultureInfo("de-DE")
            Dim h = Function(s As String) Net.WebUtility.HtmlEncode(s)
            Dim sb As New Text.StringBuilder
            sb.AppendLine("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Begleitzettel</title></head><body>")
            sb.AppendLine("<h1>Begleitzettel " & If(iArt = 2, "SEPA-Lastschrift", "SEPA-Überweisung") & "</h1>")
            sb.AppendLine("<p>Datei: " & h(IO.Path.GetFileName(sFile)) & "<br>Auftraggeber: " & h(sName) & "<br>IBAN: " & h(sIBAN) & " BIC: " & h(sBIC) &
                          "<br>" & If(iArt = 2, "Fälligkeit", "Ausführung") & ": " & dAusf.ToString("dd.MM.yyyy") & "<br>Anzahl Posten: " & recs.Count & "</p>")
            sb.AppendLine("<table border=""1""><tr><th>Nr.</th><th>Name</th><th>IBAN</th><th>BIC</th><th>Verwendungszweck</th><th>Betrag EUR</th></tr>")
            For i = 0 To recs.Count - 1
                Dim r = recs(i)
                sb.AppendLine("<tr><td>" & (i + 1) & "</td><td>" & h(r.Name) & "</td><td>" & h(r.IBAN) & "</td><td>" & h(r.BIC) & "</td><td>" & h(r.VZ) &
                              "</td><td align=""right"">" & r.Betrag.ToString("#,##0.00", de) & "</td></tr>")
            Next
            sb.AppendLine("<tr><th colspan=""5"" align=""right"">Summe</th><th align=""right"">" & recs.Sum(Function(r) r.Betrag).ToString("#,##0.00", de) & "</th></tr>")
            sb.AppendLine("</table></body></html>")
            Try
                IO.File.WriteAllText(sPath, sb.ToString())
                Return True
            Catch ex As Exception
                ErrCode = 10
                Return False
            End Try
        End Function

        Private Function E(sName As String, ParamArray content() As Object) As XElement
            Return New XElement(ns + sName, content)
        End Function

        Private Function Agt(sBic As String) As XElement
            Return E("FinInstnId", If(sBic = "", E("Othr", E("Id", "NOTPROVIDED")), E("BIC", sBic)))
        End Function
    End Class

End Namespace
