' Builds a SEPA XML file from a stored payment order and offers bank lookups for it. SEPA_Ausgeben
' opens the file through the SEPA class, writes the header from the order record, adds one
' transaction per stored position, closes the file and writes an HTML cover sheet beside it. The
' calls must reach the SEPA object in this order: CreateFile, FileInit, FileAddRec, FileEnd.
' SEPA_GetIBAN and SEPA_GetBankBic resolve a bank code through BlzItem, and each method reports
' through a pnToolsResult with "OK" or "Error" in par0.
#Region "Imports"

Imports sevSoft
Imports sevSoft.DTA

#End Region

Public Class Cmd01_SEPA

#Region "Sepa"
    ' Generiere Sepadatei
    Public Function SEPA_Ausgeben(lID As Integer, iCount As Integer, sSEPA_ExportPfad As String, sSEPA_Dateiname As String, sBegleitzettel As String) As pnToolsResult

        Dim sError As String = ""
        SEPA_Ausgeben = New pnToolsResult

        Try

            msgInfo("Sepa ausgeben ...")

            '- Init
            Dim bResult As Boolean = False
            ' Folder and file name are joined by plain concatenation, so sSEPA_ExportPfad must
            ' already end with a path separator.
            Dim sPath As String = sSEPA_ExportPfad & sSEPA_Dateiname
            Dim xmlSepa As New SEPA()
            ' If CreateFile fails, bResult stays False and the header and position steps are
            ' skipped. The library's numeric ErrCode becomes the error text.
            If xmlSepa.CreateFile(sPath) = True Then bResult = True Else sError = CStr(xmlSepa.ErrCode)

            '- Header 
            If bResult Then

                ' Reset here so that a missing order record (NoMatch) or a rejected header also
                ' stops the positions from being written.
                bResult = False

                Dim pmkf_head As New Tab_LfZahlAuftragSepa(lID)
                If pmkf_head.NoMatch = False Then
                    Dim Art = pmkf_head.Art
                    Dim AG_Name_1 = pmkf_head.AG_Name_1
                    Dim AG_Name_2 = pmkf_head.AG_Name_2
                    Dim AG_IBAN = pmkf_head.AG_IBAN
                    Dim AG_BIC = pmkf_head.AG_BIC
                    Dim PmtInfId = pmkf_head.PmtInfId
                    Dim DatAusfuehrung = pmkf_head.DatAusfuehrung
                    Dim CdtrId = pmkf_head.CdtrId
                    Dim LcCode = pmkf_head.LcCode
                    Dim SeqType = pmkf_head.SeqType

                    ' Stored IBAN and BIC can carry NUL characters and padding, and these are
                    ' stripped before the values go into the XML.
                    AG_IBAN = TrimNullChar(AG_IBAN)
                    AG_BIC = TrimNullChar(AG_BIC)

                    If xmlSepa.FileInit(Art, AG_Name_1, AG_Name_2, AG_IBAN, AG_BIC, PmtInfId, DatAusfuehrung, CdtrId, LcCode, SeqType) Then
                        bResult = True
                    Else
                        sError = CStr(xmlSepa.ErrCode)
                    End If
                End If

            End If

            '- Positions
            If bResult Then
                Dim pmkfPosl As New Tab_LfZahlAuftragSepaPosList("ParentID = " & lID)
                For Each pmkfPos In pmkfPosl.Items
                    Dim PmtId = pmkfPos.PmtId
                    Dim Betrag_EUR = pmkfPos.Betrag_EUR
                    Dim Name = pmkfPos.Name
                    Dim PmtIBAN = pmkfPos.PmtIBAN
                    Dim PmtBIC = pmkfPos.PmtBIC
                    Dim VZ = pmkfPos.VZ
                    Dim MndtId = pmkfPos.MndtId
                    Dim MndtDt = pmkfPos.MndtDt

                    PmtIBAN = TrimNullChar(PmtIBAN)
                    PmtBIC = TrimNullChar(PmtBIC)

                    ' Each position saves its own outcome: Success 0 with "erfolgreich", or 99
                    ' with the error code. The loop stops at the first rejected position, so
                    ' earlier positions stay saved as successful and later ones are not touched.
                    If xmlSepa.FileAddRec(PmtId, Betrag_EUR, Name, PmtIBAN, PmtBIC, VZ, MndtId, MndtDt) Then
                        pmkfPos.StatusInfo = "erfolgreich"
                        pmkfPos.Success = 0
                        pmkfPos.Update()
                    Else
                        pmkfPos.StatusInfo = CStr(xmlSepa.ErrCode)
                        pmkfPos.Success = 99
                        pmkfPos.Update()
                        bResult = False
                        sError = CStr(xmlSepa.ErrCode)
                        Exit For
                    End If
                Next
            End If

            '- Finish
            xmlSepa.FileEnd()

            ' FileEnd runs whenever no exception occurred. The old cover sheet is deleted before
            ' ExportHTML writes a new one, and the ExportHTML result does not change the returned
            ' status.
            File_Delete(sSEPA_ExportPfad & sBegleitzettel)
            If xmlSepa.ExportHTML(sSEPA_ExportPfad & sBegleitzettel) = False Then
            End If

        Catch ex As Exception
            sError = ex.Message
        End Try

        ' A non-empty error text gives a non-zero Len, which counts as True and turns the result
        ' into "Error".
        If Len(sError) Then
            SEPA_Ausgeben.par0 = "Error"
            SEPA_Ausgeben.par1 = sError
        Else
            SEPA_Ausgeben.par0 = "OK"
            SEPA_Ausgeben.par1 = ""
            SEPA_Ausgeben.par3 = 0
        End If

    End Function

    ''' <summary>
    ''' Calculates IBAN and BIC from bank code and account number; on success par2 holds the IBAN,
    ''' par3 the BIC and par4 an optional hint.
    ''' </summary>
    Public Function SEPA_GetIBAN(sBLZ As String, sKonto As String, iFlag As Integer) As pnToolsResult
        SEPA_GetIBAN = New pnToolsResult

        Try
            msgInfo("Sepa GetIBAN ...")

            Dim sBic As String = ""
            Dim sIBAN As String = ""
            Dim sWarning As String = ""

            Dim blz As New BlzItem(sBLZ)
            Dim isOK = blz.CalcIBAN(sKonto)
            If isOK Then
                sIBAN = blz.IBAN
                sBic = blz.BIC
                isOK = True

                ' Error code 217 does not fail the call and only adds a hint in par4 asking the
                ' user to check the account number.
                If blz.ErrCode = 217 Then sWarning = "Hinweis: Bitte nachprüfen, da Konto-Nr. nicht eindeutig!"

            End If

            If isOK Then
                SEPA_GetIBAN.par0 = "OK"
                SEPA_GetIBAN.par1 = ""
                SEPA_GetIBAN.par2 = sIBAN
                SEPA_GetIBAN.par3 = sBic
                SEPA_GetIBAN.par4 = sWarning
            Else
                SEPA_GetIBAN.par0 = "Error"
                SEPA_GetIBAN.par1 = "IBAN Konnte nicht ermittelt werden"
                SEPA_GetIBAN.par2 = ""
            End If

        Catch ex As Exception
            SEPA_GetIBAN.par0 = "Error"
            SEPA_GetIBAN.par1 = ex.Message
            SEPA_GetIBAN.par2 = ""

        End Try

    End Function

    Public Function SEPA_GetBankBic(sBLZ As String) As pnToolsResult
        SEPA_GetBankBic = New pnToolsResult

        Try
            msgInfo("Sepa GetBankBic ...")

            Dim sName As String = ""
            Dim sBic As String = ""

            Dim blz As New BlzItem(sBLZ)
            Dim isOK As Boolean
            If blz.IsValid Then
                sName = blz.Name
                sBic = blz.BIC
                isOK = True
            End If

            ' Success depends on the name length, not on isOK. A name of three characters or
            ' fewer, such as the empty name left by an invalid code, yields "Error".
            If Len(sName) > 3 Then
                SEPA_GetBankBic.par0 = "OK"
                SEPA_GetBankBic.par2 = sName
                SEPA_GetBankBic.par3 = sBic
            Else
                SEPA_GetBankBic.par0 = "Error"
                SEPA_GetBankBic.par1 = "Bank in Datenbank nicht gefunden"
            End If

        Catch ex As Exception
            SEPA_GetBankBic.par0 = "Error"
            SEPA_GetBankBic.par1 = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Cuts the string at its first NUL and trims trailing spaces. For example, "DE12  " followed
    ''' by Chr(0) gives "DE12", because InStr is 1-based and Left keeps iPos - 1 characters. An
    ''' exception leaves the empty string.
    ''' </summary>
    Public Function TrimNullChar(ByVal sString As String) As String
        TrimNullChar = ""
        Try
            Dim iPos As Integer = 0
            iPos = InStr(sString, Chr(0))
            If iPos > 0 Then TrimNullChar = RTrim(Left(sString, iPos - 1)) Else TrimNullChar = RTrim(sString)
        Catch ex As Exception

        End Try
    End Function

#End Region


End Class
