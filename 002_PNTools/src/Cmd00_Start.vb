''' <summary>
''' Routes one command-line run to a tool handler. Start builds an instance holding the raw args and
''' switches on cEinst.sGruppe to pick a StartNN method, and that method switches on cEinst.sAction
''' to choose the operation. Operands come by position from cEinst.FileArgs, usually from index 4
''' upward (SEPA from 5), and are converted with c_int, c_lng or CBool where the command needs
''' numbers or flags. Each handler gets a pnToolsResult from the command class and calls write on
''' it, so outcomes are reported through that object and not through the Boolean returns, which
''' Start does not use. Each handler catches its own exceptions and passes them to msgError, in
''' which case nothing is written.
''' </summary>
Public Class Cmd00_Start
    ''' <summary>
    ''' Set by the constructor. The handlers below read their operands from cEinst.FileArgs, not
    ''' from this field.
    ''' </summary>
    Public Args() As String
    Sub New(args() As String)
        Me.Args = args
    End Sub
    ''' <summary>
    ''' Returns False in every path. A group that matches no Case label falls through: no handler
    ''' runs and no result is written. Since each handler has its own Try, this Catch mainly sees
    ''' errors from construction and from reading cEinst.sGruppe.
    ''' </summary>
    Public Shared Function Start(args() As String) As Boolean
        Start = False
        Dim cmd As New Cmd00_Start(args)
        Try
            Select Case cEinst.sGruppe
                Case "SEPA" : cmd.Start01_SEPA()
                Case "RTF" : cmd.Start02_RTF()
                Case "UploadWCF" : cmd.Start03_UploadWCF()
                Case "SendMail" : cmd.Start04_SendMail()
                Case "FTP" : cmd.Start05_FTP()
                Case "Json" : cmd.Start06_Json()
                Case "OMD" : cmd.Start07_OMD()
                Case "Craftnote" : cmd.Start08_CraftNote()
                Case "BMP" : cmd.Start09_BMP()
                Case "PDF" : cmd.Start10_PDF()
                Case "QR" : cmd.Start11_QR()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' SEPA operands start at FileArgs(5), one slot later than the other groups. An action not
    ''' listed here leaves res unset and writes nothing.
    ''' </summary>
    Private Function Start01_SEPA() As Boolean
        Start01_SEPA = False
        Try
            Dim cmd1 As New Cmd01_SEPA
            Dim res As pnToolsResult
            Select Case cEinst.sAction
                Case "SEPA_GetIBAN" : ProBar1_Text = "IBAN ermitteln ..."
                    ' FileArgs(7) goes through c_int, while FileArgs(5) and (6) are passed as
                    ' text.
                    res = cmd1.SEPA_GetIBAN(cEinst.FileArgs(5), cEinst.FileArgs(6), c_int(cEinst.FileArgs(7)))
                    res.write()
                Case "SEPA_Ausgeben"
                    ' Read_Weitere is called before the operands are read and SEPA_Ausgeben runs.
                    ' The other two SEPA actions skip this step.
                    cEinst.Read_Weitere()
                    ' c_int converts FileArgs(5) and c_lng converts FileArgs(6). FileArgs(7) to
                    ' (9) pass through as text.
                    res = cmd1.SEPA_Ausgeben(c_int(cEinst.FileArgs(5)), c_lng(cEinst.FileArgs(6)), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9))
                    res.write()
                Case "SEPA_GetBankBic"
                    res = cmd1.SEPA_GetBankBic(cEinst.FileArgs(5))
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' The converter's Boolean becomes this method's return value. cmd2.Res is written whether or
    ''' not the conversion succeeded, because the converter records failures in Res instead of
    ''' throwing.
    ''' </summary>
    Private Function Start02_RTF() As Boolean
        Start02_RTF = False
        Try
            Dim cmd2 As New Cmd02_RTF
            Dim res As pnToolsResult
            Select Case cEinst.sAction
                Case "RTF_2PlainText"
                    ' FileArgs(4) is the RTF source file and FileArgs(5) the text target.
                    Start02_RTF = cmd2.RTF_2PlainText(cEinst.FileArgs(4), cEinst.FileArgs(5))
                    res = cmd2.Res
                    res.write()
                Case "RTF_2AccHTMLPlainText"
                    Start02_RTF = cmd2.RTF_2AccHtmlPlainText(cEinst.FileArgs(4), cEinst.FileArgs(5))
                    res = cmd2.Res
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Only the Cmd03_UploadWCF constructor is invoked, with FileArgs(4) to (8), before its res is
    ''' read and written.
    ''' </summary>
    Private Function Start03_UploadWCF() As Boolean
        Start03_UploadWCF = False
        Try
            Dim res As pnToolsResult
            Select Case cEinst.sAction
                Case "UploadWCF"
                    Dim cmd3 As New Cmd03_UploadWCF(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8))
                    res = cmd3.res
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Private Function Start04_SendMail() As Boolean
        Start04_SendMail = False
        Try
            Dim res As pnToolsResult
            Select Case cEinst.sAction
                Case "SendMail_Exchange365"
                Case "SendMail_SMTP"
                    ' The twelve mail operands occupy FileArgs(4) to (15) in this fixed order and
                    ' stay strings here. Port and SSL flag are converted inside SendMail_SMTP.
                    Dim sHost As String = cEinst.FileArgs(4)
                    Dim sAccount As String = cEinst.FileArgs(5)
                    Dim sPWD As String = cEinst.FileArgs(6)
                    Dim sPort As String = cEinst.FileArgs(7)
                    Dim isSSL As String = cEinst.FileArgs(8)
                    Dim sFromMailAdr As String = cEinst.FileArgs(9)
                    Dim sFromDisplay As String = cEinst.FileArgs(10)
                    Dim sTo As String = cEinst.FileArgs(11)
                    Dim sCC As String = cEinst.FileArgs(12)
                    Dim sSubject As String = cEinst.FileArgs(13)
                    Dim sBody As String = cEinst.FileArgs(14)
                    Dim sAttachments As String = cEinst.FileArgs(15)
                    res = Cmd04_SendMail.SendMail_SMTP(sHost, sAccount, sPWD, sPort, isSSL, sFromMailAdr, sFromDisplay, sTo, sCC, sSubject, sBody, sAttachments)
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function

    ''' <summary>
    ''' All FTP actions share FileArgs(4) to (8) as their first five operands. Download and upload
    ''' add more after them.
    ''' </summary>
    Private Function Start05_FTP() As Boolean
        Start05_FTP = False
        Try
            Dim cmd5 As New Cmd05_FTP
            Dim res As pnToolsResult
            Select Case cEinst.sAction
                Case "FTP_Dir" : ProBar1_Text = "FTP Verzeichnis lesen ..."
                    res = cmd5.FTP_Dir(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8))
                    res.write()
                Case "FTP_Download" : ProBar1_Text = "FTP Datei herunterladen ..."
                    ' CBool on FileArgs(10) accepts "True", "False" or numeric text, where nonzero
                    ' means True. Any other text raises, which lands in msgError, and no result is
                    ' written.
                    res = cmd5.FTP_Download(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9), CBool(cEinst.FileArgs(10)))
                    res.write()
                Case "FTP_Download_ByFilter" : ProBar1_Text = "FTP Datei herunterladen ..."
                    res = cmd5.FTP_Download_ByFilter(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9), CBool(cEinst.FileArgs(10)))
                    res.write()
                Case "FTP_Upload" : ProBar1_Text = "FTP Datei hochladen ..."
                    ' Upload takes six text operands, FileArgs(4) to (9), and no Boolean flag.
                    res = cmd5.FTP_Upload(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8), cEinst.FileArgs(9))
                    res.write()
                Case "FTP_Delete" : ProBar1_Text = "FTP Datei löschen ..."
                    res = cmd5.FTP_Delete(cEinst.FileArgs(4), cEinst.FileArgs(5), cEinst.FileArgs(6), cEinst.FileArgs(7), cEinst.FileArgs(8))
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    Private Function Start06_Json() As Boolean
        Start06_Json = False
        Try
            Dim cmd6 As New Cmd06_Json
            Dim res As pnToolsResult
            Select Case cEinst.sAction
                Case "Json_2Xml"
                    Dim sFileJson As String = cEinst.FileArgs(4)
                    Dim sFileXml As String = cEinst.FileArgs(5)
                    Dim sRoot As String = cEinst.FileArgs(6)
                    ' The return value and cmd6.Res are set by Json_2Xml. Res is written on both
                    ' success and failure.
                    Start06_Json = cmd6.Json_2Xml(sFileJson, sFileXml, sRoot)
                    res = cmd6.Res
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' res starts as a new pnToolsResult here, so the Case Else branch can set ErrorMsg on it. For
    ''' example, sAction "OMD_X" writes the ErrorMsg "OMD_X nicht unterstützt!".
    ''' </summary>
    Private Function Start07_OMD() As Boolean
        Start07_OMD = False
        Try
            Dim cmd7 As New Cmd07_OMD
            Dim res As New pnToolsResult
            Select Case cEinst.sAction
                Case "OMD_GetByArtikelNr"
                    ' Each OMD action calls Read_Weitere before reading its operands and calling
                    ' cmd7.
                    cEinst.Read_Weitere()
                    Dim sLFNr As String = cEinst.FileArgs(4)
                    Dim sIdentNr As String = cEinst.FileArgs(5)
                    Dim sArtikelNr As String = cEinst.FileArgs(6)
                    Dim sDatapackage As String = cEinst.FileArgs(7)
                    Dim sRetXmlFile As String = cEinst.FileArgs(8)
                    res = cmd7.OMD_GetByArtikelNr(sLFNr, sIdentNr, sArtikelNr, sDatapackage, sRetXmlFile)
                    res.write()
                Case "OMD_GetPicture"
                    cEinst.Read_Weitere()
                    Dim sLFNr As String = cEinst.FileArgs(4)
                    Dim sPicGUID As String = cEinst.FileArgs(5)
                    res = cmd7.OMD_GetPicture(sLFNr, sPicGUID)
                    res.write()
                Case "OMD_GetDocument"
                    cEinst.Read_Weitere()
                    Dim sLFNr As String = cEinst.FileArgs(4)
                    Dim sGUID As String = cEinst.FileArgs(5)
                    res = cmd7.OMD_GetDocument(sLFNr, sGUID)
                    res.write()
                Case Else
                    res.ErrorMsg = cEinst.sAction & " nicht unterstützt!"
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' An empty action matches the first Case and writes nothing. Any other action writes the
    ''' not-supported message.
    ''' </summary>
    Private Function Start08_CraftNote() As Boolean
        Start08_CraftNote = False
        Try
            Dim cmd8 As New Cmd08_CraftNote
            Dim res As New pnToolsResult
            Select Case cEinst.sAction
                Case ""
                Case Else
                    res.ErrorMsg = cEinst.sAction & " nicht unterstützt!"
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Both BMP actions are shared functions called on the class itself, so no instance is created.
    ''' </summary>
    Private Function Start09_BMP() As Boolean
        Start09_BMP = False
        Try
            Dim res As New pnToolsResult
            Select Case cEinst.sAction
                Case "BMP_FileVerkleinern"
                    Dim sFileBmpAlt As String = cEinst.FileArgs(4)
                    Dim sFileBmpNew As String = cEinst.FileArgs(5)
                    ' percent comes from FileArgs(6) through c_int. The file paths are passed
                    ' unchanged.
                    Dim percent As Integer = c_int(cEinst.FileArgs(6))
                    res = Cmd09_BMP.BMP_FileVerkleinern(sFileBmpAlt, sFileBmpNew, percent)
                    res.write()
                Case "BMP_FileRotate90R"
                    Dim sFileBmpAlt As String = cEinst.FileArgs(4)
                    Dim sFileBmpNew As String = cEinst.FileArgs(5)
                    res = Cmd09_BMP.BMP_FileRotate90R(sFileBmpAlt, sFileBmpNew)
                    res.write()
                Case Else
                    res.ErrorMsg = cEinst.sAction & " nicht unterstützt!"
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Unknown actions write "&lt;action&gt; nicht unterstützt!" through the Case Else branch, as
    ''' in the OMD handler.
    ''' </summary>
    Private Function Start10_PDF() As Boolean
        Start10_PDF = False
        Try
            Dim res As New pnToolsResult
            Dim cmd10 As New Cmd10_PDF
            Select Case cEinst.sAction
                Case "PDF_AddAttach"
                    Dim sFilePdf As String = cEinst.FileArgs(4)
                    Dim sFileSave As String = cEinst.FileArgs(5)
                    Dim sFileAttach As String = cEinst.FileArgs(6)
                    ' The Integer from c_int is assigned directly to the TConformanceType enum, so
                    ' FileArgs(7) must hold the enum's numeric value.
                    Dim confo As PN_Tools.DynaPDF.TConformanceType = c_int(cEinst.FileArgs(7))
                    ' FileArgs(5) is the save target and FileArgs(6) the attachment, but AddAttach
                    ' takes the attachment before the save path. FileArgs(8) is passed through as
                    ' text.
                    res = cmd10.AddAttach(sFilePdf, sFileAttach, sFileSave, confo, cEinst.FileArgs(8))
                    res.write()
                Case "PDF_GetAttach"
                    Dim sFilePdf As String = cEinst.FileArgs(4)
                    ' getAttach needs only the PDF path in FileArgs(4).
                    res = cmd10.getAttach(sFilePdf)
                    res.write()
                Case Else
                    res.ErrorMsg = cEinst.sAction & " nicht unterstützt!"
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
    ''' <summary>
    ''' The QR operands FileArgs(4) to (9), including scale and pixels per module, are forwarded as
    ''' strings without conversion here.
    ''' </summary>
    Private Function Start11_QR() As Boolean
        Start11_QR = False
        Try
            Dim res As New pnToolsResult
            Select Case cEinst.sAction
                Case "QR_CreateEpcCodeBmp"
                    Dim version As String = cEinst.FileArgs(4)
                    Dim text As String = cEinst.FileArgs(5)
                    Dim scale As String = cEinst.FileArgs(6)
                    Dim pixelPerModul As String = cEinst.FileArgs(7)
                    Dim imageFile As String = cEinst.FileArgs(8)
                    Dim daSaveLog As String = cEinst.FileArgs(9)
                    res = Cmd11_QR.CreateEpcCodeBmp(version, text, scale, pixelPerModul, imageFile, daSaveLog)
                    res.write()
                Case Else
                    res.ErrorMsg = cEinst.sAction & " nicht unterstützt!"
                    res.write()
            End Select
        Catch ex As Exception
            msgError(ex)
        End Try
    End Function
End Class
