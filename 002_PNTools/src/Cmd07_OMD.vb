' Fetches product master data, pictures and documents for articles from a supplier's
' open-master-data REST service and stores them in the article tables. Each public entry point
' loads the supplier record and stops unless that record enables the service. It then picks
' credentials by supplier group, gets a bearer token through getToken and getTokenU into the
' shared mToken field, and only then runs the data request or a file download. Article data
' arrives as JSON and is turned into XML rooted at "openMasterData". SaveToArtikelOMD splits that
' XML into the OMD row and its picture, document and packaging-unit child rows, then
' Copy_OMD2Artikel updates the article itself. mURLToken and mURLData are set from the supplier
' record on every call, so the token and data requests depend on an entry point having run first.
Imports System.Net

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

''' <summary>
''' The three properties carry the endpoints and token of the current call between methods; every
''' entry point overwrites them, so overlapping calls on one instance share them.
''' </summary>
Public Class Cmd07_OMD

    ''' <summary>
    ''' Token endpoint from the supplier record; getTokenU and getToken_Refresh post to it.
    ''' </summary>
    Property mURLToken As String = ""
    ''' <summary>
    ''' Base data address from the supplier record; getData appends "/bySupplierPID" to it.
    ''' </summary>
    Property mURLData As String = ""
    ''' <summary>
    ''' Bearer token filled through getToken's ByRef argument and sent by getData and
    ''' File_Download1; an empty value means no token was obtained and the entry points stop there.
    ''' </summary>
    Property mToken As String = ""

    ''' <summary>
    ''' The same key decrypts the ini passwords and supplier-record secrets, and encrypts and
    ''' decrypts the tokens cached by getToken, so all of these values depend on it.
    ''' </summary>
    Const KriptKey As String = "<KRIPT_KEY>"

    ''' <summary>
    ''' Result is isOK only when a token was obtained, the service returned data and the written
    ''' JSON file is larger than 10 bytes; Res is replaced by each step, so only the last step's
    ''' error message survives.
    ''' </summary>
    Function OMD_GetByArtikelNr(sLFNr As String, sIdentNr As String, sArtikelNr As String, sDatapackage As String, sRetXmlFile As String) As pnToolsResult
        Dim Res As New pnToolsResult

        Try
            Dim isOK = False
            Dim sGrantType As String = ""
            Dim sClient_id As String = ""
            Dim sClient_secret As String = ""
            Dim sKunde As String = ""
            Dim sPass As String = ""
            Dim sUser As String = ""

            ' Without a matching supplier record, or with the service switched off, isOK stays
            ' false and the freshly created result is returned untouched.
            Dim tabL As New Tab_LF(c_int(sLFNr))
            If Not tabL.NoMatch Then
                If tabL.OMD_Support Then
                    mURLData = tabL.OMD_Url
                    mURLToken = tabL.OMD_UrlToken

                    isOK = True
                End If
            End If

            If isOK Then
                ' The caller's comma list becomes a pipe list, e.g. "basic,prices" becomes
                ' "basic|prices", which is sent as the datapackage value.
                sDatapackage = Replace(sDatapackage, ",", "|")

                sGrantType = "client_credentials"

                ' For the group matched by the first Case, the ini user and password go into the
                ' token request as username and password, and the client id and secret come
                ' encrypted from the supplier record; for every other group the ini user is the
                ' client id and the ini password is the client secret.
                Select Case tabL.OMD_LFGrp
                    Case "GC-Gruppe"
                        sUser = Hw_getini("OMD", sLFNr & "_Benutzer")
                        sPass = str_Entschluesseln(Hw_getini("OMD", sLFNr & "_Passwort"), KriptKey)
                        sClient_id = str_Entschluesseln(tabL.OMD_Client_ID, KriptKey)
                        sClient_secret = str_Entschluesseln(tabL.OMD_Client_Secret, KriptKey)
                    Case Else
                        sClient_id = Hw_getini("OMD", sLFNr & "_Benutzer")
                        sClient_secret = str_Entschluesseln(Hw_getini("OMD", sLFNr & "_Passwort"), KriptKey)
                End Select

                ' Sent as customerId by getData; an empty customer number leaves that parameter
                ' out.
                sKunde = tabL.KundenNr

                ' Resets the debug log; later messages and errors are put in front of this line.
                Debug_InfoText = "omdTest " & Date.Now.ToString

                ' getToken clears mToken before it tries anything, so a failed token request
                ' leaves it empty and the length check skips the data request.
                Res = getToken(sLFNr, sClient_id, sClient_secret, sUser, sPass, mToken)
                If Len(mToken) > 0 Then
                    Dim sRetJson As String = ""
                    ' The package list is passed twice, once as the query value and once as the
                    ' suffix of getData's temp file name.
                    Res = getData(sArtikelNr, sDatapackage, sKunde, sDatapackage, sRetJson)
                    If Len(sRetJson) > 0 Then

                        ' Json.NET wraps the JSON in a root element with this name, and
                        ' SaveToArtikelOMD looks for the same name, so both must stay identical.
                        Dim sRetOMDData = JsonConvert.DeserializeXNode(sRetJson, "openMasterData").ToString

                        File_WriteAllText(sRetXmlFile, sRetOMDData, True)
                        ' Replaces every ".xml" in the path, e.g. "C:\t\a.xml" becomes
                        ' "C:\t\a.json"; a path without ".xml" stays the same, and the JSON is
                        ' then written over the XML file.
                        sRetXmlFile = Replace(sRetXmlFile, ".xml", ".json")

                        File_WriteAllText(sRetXmlFile, sRetJson, True)

                        ' SaveToArtikelOMD gets Res and hands it back, with ErrorMsg set if
                        ' storing raised an error.
                        Res = SaveToArtikelOMD(sIdentNr, tabL.Kennzeichen, sRetOMDData, Res)

                        ' sRetXmlFile now holds the JSON path, so the size test checks the raw
                        ' JSON copy.
                        If File_getSize(sRetXmlFile) > 10 Then
                            Res.isOK = True
                        End If

                    End If
                End If


            End If
        Catch ex As Exception
            ' isOK keeps whatever value it had when the exception was raised; the message also
            ' goes in front of the debug log.
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Downloads one picture already listed in Tab_ArtikelOMDPictures under the given GUID, so
    ''' OMD_GetByArtikelNr must have stored the picture row, with its url and extension, beforehand.
    ''' </summary>
    Public Function OMD_GetPicture(sLFNr As String, sPicGUID As String) As pnToolsResult
        Dim Res As New pnToolsResult

        Try
            Dim isOK = False
            Dim sGrantType As String = ""
            Dim sClient_id As String = ""
            Dim sClient_secret As String = ""
            Dim sKunde As String = ""
            Dim sPass As String = ""
            Dim sUser As String = ""

            Dim tabL As New Tab_LF(c_int(sLFNr))
            If Not tabL.NoMatch Then
                If tabL.OMD_Support Then
                    mURLData = tabL.OMD_Url
                    mURLToken = tabL.OMD_UrlToken

                    isOK = True
                End If
            End If

            If isOK Then
                sGrantType = "client_credentials"

                Select Case tabL.OMD_LFGrp
                    Case "GC-Gruppe"
                        sUser = Hw_getini("OMD", sLFNr & "_Benutzer")
                        sPass = str_Entschluesseln(Hw_getini("OMD", sLFNr & "_Passwort"), KriptKey)
                        sClient_id = str_Entschluesseln(tabL.OMD_Client_ID, KriptKey)
                        sClient_secret = str_Entschluesseln(tabL.OMD_Client_Secret, KriptKey)
                    Case Else
                        sClient_id = Hw_getini("OMD", sLFNr & "_Benutzer")
                        sClient_secret = str_Entschluesseln(Hw_getini("OMD", sLFNr & "_Passwort"), KriptKey)
                End Select

                sKunde = tabL.KundenNr

                Debug_InfoText = "omdTest " & Date.Now.ToString

                ' A token is requested as in the other entry points, but the download itself goes
                ' through File_Download2, which sends neither the token nor the customer number.
                Res = getToken(sLFNr, sClient_id, sClient_secret, sUser, sPass, mToken)
                If Len(mToken) > 0 Then

                    Dim tabP As New Tab_ArtikelOMDPictures(sPicGUID)
                    If Not tabP.NoMatch Then
                        ' Temp name from the row's GUID and stored extension, e.g. GUID "abc" with
                        ' extension "jpg" gives PathTemp & "abc.jpg".
                        Dim sZFile As String = cEinst.PathTemp & tabP.GUID & "." & tabP.DateiEndung

                        Res = File_Download2(tabP.url, sKunde, sZFile)
                        ' File_Download2 deletes the target first, so a file found here was
                        ' written by this download.
                        If File_isExist(sZFile) Then
                            ' A picture that was imported before keeps its image and article link.
                            If tabP.BildID = 0 Then
                                ' The imported image id is stored on the picture row so that a
                                ' later call skips the import, and the Tab_ArtikelBilder row links
                                ' the image to the article.
                                tabP.BildID = Tab_Bilder.Import(sZFile, tabP.IdentNr, tabP.description, "Import OMD")
                                tabP.Update()
                                Dim tabB = New Tab_ArtikelBilder
                                tabB.BildID = tabP.BildID
                                tabB.IdentNr = tabP.IdentNr
                                tabB.Insert()
                            End If

                            ' isOK is set even when the picture was imported earlier, as long as
                            ' the download worked.
                            Res.isOK = True
                        End If


                    End If

                End If
            End If
        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Same flow as OMD_GetPicture, for a row in Tab_ArtikelOMDDocuments; the downloaded file is
    ''' filed as an article document instead of an image.
    ''' </summary>
    Public Function OMD_GetDocument(sLFNr As String, sGUID As String) As pnToolsResult
        Dim Res As New pnToolsResult

        Try
            Dim isOK = False
            Dim sGrantType As String = ""
            Dim sClient_id As String = ""
            Dim sClient_secret As String = ""
            Dim sKunde As String = ""
            Dim sPass As String = ""
            Dim sUser As String = ""

            Dim tabL As New Tab_LF(c_int(sLFNr))
            If Not tabL.NoMatch Then
                If tabL.OMD_Support Then
                    mURLData = tabL.OMD_Url
                    mURLToken = tabL.OMD_UrlToken

                    isOK = True
                End If
            End If

            If isOK Then
                sGrantType = "client_credentials"

                Select Case tabL.OMD_LFGrp
                    Case "GC-Gruppe"
                        sUser = Hw_getini("OMD", sLFNr & "_Benutzer")
                        sPass = str_Entschluesseln(Hw_getini("OMD", sLFNr & "_Passwort"), KriptKey)
                        sClient_id = str_Entschluesseln(tabL.OMD_Client_ID, KriptKey)
                        sClient_secret = str_Entschluesseln(tabL.OMD_Client_Secret, KriptKey)
                    Case Else
                        sClient_id = Hw_getini("OMD", sLFNr & "_Benutzer")
                        sClient_secret = str_Entschluesseln(Hw_getini("OMD", sLFNr & "_Passwort"), KriptKey)
                End Select

                sKunde = tabL.KundenNr

                Debug_InfoText = "OMD_GetDocument " & Date.Now.ToString

                Res = getToken(sLFNr, sClient_id, sClient_secret, sUser, sPass, mToken)
                If Len(mToken) > 0 Then

                    Dim tabD As New Tab_ArtikelOMDDocuments(sGUID)
                    If Not tabD.NoMatch Then
                        Dim sZFile As String = cEinst.PathTemp & tabD.GUID & "." & tabD.DateiEndung
                        ' Overrides the line before, so the temp file always gets ".pdf" whatever
                        ' extension the row holds.
                        sZFile = cEinst.PathTemp & tabD.GUID & ".pdf"

                        Res = File_Download2(tabD.url, sKunde, sZFile)
                        If File_isExist(sZFile) Then

                            ' Index text for the document store: the description, or the type
                            ' description when the description is empty.
                            Dim sIndex As String = tabD.description
                            If Len(sIndex) = 0 Then
                                sIndex = tabD.TypeBeschreibung
                            End If

                            ' A document that was imported before keeps its entry.
                            If tabD.DateiNr = 0 Then
                                ' The returned document number is written to the row, and the
                                ' check above then skips any later import.
                                tabD.DateiNr = Tab_DokumentDateien.ImportArtikelDoc(sZFile, sIndex, tabD.IdentNr, "Import OMD", "")

                                tabD.Update()
                            End If

                            Res.isOK = True
                        End If


                    End If

                End If
            End If
        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Walks the children of the XML root: identifiers go straight into fields, and each section's
    ''' inner XML is kept as raw text with a timestamp and parsed into columns by its helper.
    ''' Pictures and documents of the article are deleted before the first such element so the lists
    ''' are rebuilt. The row is then inserted or updated and copied into the article.
    ''' </summary>
    Private Function SaveToArtikelOMD(sIdentNr As String, sLFKennz As String, xml As String, res As pnToolsResult) As pnToolsResult

        Try
            '' ++++++++++++++ OD-Bereich in XmlNode ++++++++++++++++++++
            Dim xmlOMD = XML_GetRootNode(xml, "openMasterData")

            ' When no root node comes back, nothing is stored and res is returned unchanged.
            If Not IsNothing(xmlOMD) Then
                ' Only collects the raw section text during this call; this object is never saved.
                Dim tabOMD = New Tab_ArtikelOMD
                Dim FirstPic = True
                Dim FirstDoc = True

                ' Loads the article's existing OMD row if there is one; on update, fields not
                ' present in this response keep their stored values.
                Dim xSave = New Tab_ArtikelOMD(sIdentNr)
                xSave.LfKennz = sLFKennz

                Dim sInhalt As String

                For Each xmlNode As Xml.XmlNode In xmlOMD.ChildNodes
                    Select Case xmlNode.Name
                        Case "gtin"
                            xSave.gtin = xmlNode.InnerText
                        Case "manufacturerId"
                            xSave.manufacturerId = xmlNode.InnerText
                        Case "manufacturerIdType"
                            xSave.manufacturerIdType = xmlNode.InnerText
                        Case "manufacturerPid"
                            xSave.manufacturerPid = xmlNode.InnerText
                        Case "supplierPid"
                            xSave.supplierPid = xmlNode.InnerText

                        Case "basic"
                            sInhalt = xmlNode.InnerXml
                            ' A non-zero length counts as True, so empty sections are skipped and
                            ' the stored text and columns of that section stay as they were.
                            If Len(sInhalt) Then
                                ' Json.NET turns a JSON array into repeated elements of the same
                                ' name, so several blocks are joined here, e.g. two "basic"
                                ' elements give one text with both blocks.
                                tabOMD.basic &= vbCrLf & "<basic>" & vbCrLf & sInhalt & vbCrLf & "</basic>"
                                xSave.basic = tabOMD.basic
                                xSave.GetTime_basic = Date.Now

                                SaveToArtikelOMD_Basic(xSave, xmlNode)
                            End If

                        Case "additional"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                tabOMD.additional &= vbCrLf & "<additional>" & vbCrLf & sInhalt & vbCrLf & "</additional>"
                                xSave.additional = tabOMD.additional
                                xSave.GetTime_additional = Date.Now

                                SaveToArtikelOMD_Add(xSave, xmlNode)
                            End If

                        Case "prices"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                tabOMD.prices &= vbCrLf & "<prices>" & vbCrLf & sInhalt & vbCrLf & "</prices>"
                                xSave.prices = tabOMD.prices
                                xSave.GetTime_prices = Date.Now

                                SaveToArtikelOMD_Prices(xSave, xmlNode)
                            End If

                        Case "descriptions"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                tabOMD.descriptions &= vbCrLf & "<descriptions>" & vbCrLf & sInhalt & vbCrLf & "</descriptions>"
                                xSave.descriptions = tabOMD.descriptions
                                xSave.GetTime_descriptions = Date.Now

                                SaveToArtikelOMD_Des(xSave, xmlNode)
                            End If

                        Case "logistics"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                tabOMD.logistics &= vbCrLf & "<logistics>" & vbCrLf & sInhalt & vbCrLf & "</logistics>"
                                xSave.logistics = tabOMD.logistics
                                xSave.GetTime_logistics = Date.Now

                                SaveToArtikelOMD_Logistics(xSave, xmlNode)
                            End If

                        ' Spare part lists are only kept as raw text; no columns are filled from
                        ' them.
                        Case "sparepartlists"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                tabOMD.sparepartlists &= vbCrLf & "<sparepartlists>" & vbCrLf & sInhalt & vbCrLf & "</sparepartlists>"
                                xSave.sparepartlists = tabOMD.sparepartlists
                                xSave.GetTime_sparepartlists = Date.Now

                            End If

                        Case "pictures"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                ' Each "pictures" element is one picture after the array
                                ' conversion, so the old rows are deleted only once; deleting for
                                ' every element would leave only the last picture.
                                If FirstPic Then
                                    FirstPic = False
                                    Dim tabX As New Tab_ArtikelOMDPictures
                                    tabX.deleteByIdentNr(xSave.IdentNr)
                                End If

                                tabOMD.pictures &= vbCrLf & "<pictures>" & vbCrLf & sInhalt & vbCrLf & "</pictures>"
                                xSave.pictures = tabOMD.pictures
                                xSave.GetTime_pictures = Date.Now

                                SaveToArtikelOMD_Pictures(xSave, xmlNode)


                            End If

                        Case "documents"
                            sInhalt = xmlNode.InnerXml
                            If Len(sInhalt) Then
                                ' Same single delete as for pictures, so every "documents" element
                                ' adds its own row.
                                If FirstDoc Then
                                    FirstDoc = False
                                    Dim tabX As New Tab_ArtikelOMDDocuments
                                    tabX.deleteByIdentNr(xSave.IdentNr)
                                End If

                                tabOMD.documents &= vbCrLf & "<documents>" & vbCrLf & sInhalt & vbCrLf & "</documents>"
                                xSave.documents = tabOMD.documents
                                xSave.GetTime_documents = Date.Now

                                SaveToArtikelOMD_Documents(xSave, xmlNode)
                            End If

                    End Select
                Next

                ' NoMatch still reflects the lookup made by the constructor above.
                If xSave.NoMatch Then
                    xSave.Insert()
                Else
                    xSave.Update()
                End If
                ' Runs after the save because Copy_OMD2Artikel reads the OMD row back from the
                ' table.
                Copy_OMD2Artikel(sIdentNr)

            End If


        Catch ex As Exception
            ' The helpers catch their own errors and their results are not checked, so only
            ' exceptions raised in this method reach res.
            res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try


        Return res
    End Function

    ''' <summary>
    ''' Reads the minimum order quantity and unit from the "additional" section; other elements are
    ''' ignored.
    ''' </summary>
    Private Function SaveToArtikelOMD_Add(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "minOrderQuantity"
                        artOMD.add_minOrderQuantity = c_dbl(x.InnerText)
                    Case "minOrderUnit"
                        artOMD.add_minOrderUnit = x.InnerText
                End Select
            Next

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Fills the basic columns from the "basic" section; unknown elements are ignored.
    ''' </summary>
    Private Function SaveToArtikelOMD_Basic(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "productType"
                        artOMD.bas_productType = x.InnerText
                        ' ProductTypeBeschreibung is read only after the code is assigned, giving
                        ' the code, a space and the description.
                        artOMD.bas_productType &= " " & artOMD.ProductTypeBeschreibung
                    Case "startOfValidity"
                        artOMD.bas_startOfValidity = x.InnerText
                    Case "productShortDescr"
                        ' Capped at 255 characters.
                        artOMD.bas_productShortDescr = c_left(x.InnerText, 255)
                    Case "priceOnDemand"
                        artOMD.bas_priceOnDemand = c_bool(x.InnerText)
                End Select
            Next

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Each price element holds value, basis and quantityUnit children, which are read the same way
    ''' for list, recommended and net price.
    ''' </summary>
    Private Function SaveToArtikelOMD_Prices(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "listPrice"
                        artOMD.pri_listPrice = getChildNode_dbl(x, "value")
                        artOMD.pri_listPrice_basis = getChildNode_dbl(x, "basis")
                        artOMD.pri_listPrice_ME = getChildNode_str(x, "quantityUnit")
                    Case "rrp"
                        artOMD.pri_rrp = getChildNode_dbl(x, "value")
                        artOMD.pri_rrp_basis = getChildNode_dbl(x, "basis")
                        artOMD.pri_rrp_ME = getChildNode_str(x, "quantityUnit")
                    Case "netPrice"
                        artOMD.pri_netPrice = getChildNode_dbl(x, "value")
                        artOMD.pri_netPrice_basis = getChildNode_dbl(x, "basis")
                        artOMD.pri_netPrice_ME = getChildNode_str(x, "quantityUnit")

                End Select
            Next

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Fills the description columns; afterwards the basic short description gets a fallback.
    ''' </summary>
    Private Function SaveToArtikelOMD_Des(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "shorttext1"
                        artOMD.des_shorttext1 = x.InnerText
                    Case "shorttext2"
                        artOMD.des_shorttext2 = x.InnerText
                    Case "productDescr"
                        Dim s = x.InnerText
                        ' After the JSON-to-XML step, the "<br />" markup appears as literal text,
                        ' so InnerText contains it and it is turned into line breaks; other markup
                        ' stays.
                        s = Replace(s, "<br />", vbCrLf)
                        artOMD.des_productDescr = s
                    Case "marketingText"
                        artOMD.des_marketingText = x.InnerText
                End Select
            Next

            ' Filled from the two short texts only when still empty; if "descriptions" comes
            ' before "basic" in the XML, the later basic value overwrites this fallback.
            If artOMD.bas_productShortDescr = "" Then
                artOMD.bas_productShortDescr = str_sNLs(artOMD.des_shorttext1, artOMD.des_shorttext2, 0)
            End If

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Deletes the article's packaging units once, before the first "packagingUnits" element, then
    ''' writes one row per element.
    ''' </summary>
    Private Function SaveToArtikelOMD_Logistics(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult
        Dim isFirst As Boolean


        Try
            isFirst = True
            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "packagingUnits"
                        If isFirst Then
                            isFirst = False
                            Dim tab = New Tab_ArtikelOMDPackagingUnit
                            tab.deleteByIdentNr(artOMD.IdentNr)
                        End If
                        SaveToArtikelOMD_Logistics_Units(artOMD, x)
                End Select
            Next


        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function
    ''' <summary>
    ''' Builds one packaging-unit row from one element and inserts it only if its quantity is not
    ''' zero.
    ''' </summary>
    Private Function SaveToArtikelOMD_Logistics_Units(artOMD As Tab_ArtikelOMD, nodeUnits As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            Dim tabX As New Tab_ArtikelOMDPackagingUnit

            tabX.IdentNr = artOMD.IdentNr

            For Each x As Xml.XmlNode In nodeUnits.ChildNodes
                Select Case x.Name
                    Case "packagingType"
                        tabX.packagingType = x.InnerText
                        ' The description is read after the type is assigned, giving the type, a
                        ' space and the description.
                        tabX.packagingType &= " " & tabX.packagingTypeBeschreibung
                    Case "quantity"
                        tabX.quantity = c_dbl(x.InnerText)
                End Select
            Next

            ' An element without a usable non-zero quantity, e.g. one with only packagingType,
            ' writes no row.
            If tabX.quantity <> 0 Then
                ' Every inserted unit gets a new GUID; the delete in SaveToArtikelOMD_Logistics
                ' keeps older units from piling up.
                tabX.GUID = GUID_Create()
                tabX.IdentNr = artOMD.IdentNr
                tabX.Insert()
            End If

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Turns one picture element into a row, unless a row with the same article and url already
    ''' exists.
    ''' </summary>
    Private Function SaveToArtikelOMD_Pictures(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            Dim tabPic As New Tab_ArtikelOMDPictures

            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "url"
                        tabPic.url = x.InnerText
                    Case "urlThumbnail"
                        tabPic.urlThumbnail = x.InnerText
                    Case "type"
                        tabPic.type = x.InnerText
                    Case "use"
                        tabPic.use = x.InnerText
                    Case "substituteId"
                        tabPic.substituteId = c_bool(x.InnerText)
                    Case "description"
                        tabPic.description = x.InnerText
                    Case "sortOrder"
                        tabPic.sortOrder = c_int(x.InnerText)
                    Case "size"
                        tabPic.size = c_int(x.InnerText)
                    Case "filename"
                        tabPic.filename = x.InnerText
                End Select
            Next

            ' SaveToArtikelOMD has deleted the article's pictures before the first one, so a match
            ' here means the same url appeared earlier in this response.
            Dim tabPic1 As New Tab_ArtikelOMDPictures(artOMD.IdentNr, tabPic.url)

            If tabPic1.NoMatch Then
                tabPic1 = tabPic
                tabPic1.GUID = GUID_Create()
                tabPic1.IdentNr = artOMD.IdentNr
                tabPic1.OMDTime = Date.Now
                ' The url's extension is stored because OMD_GetPicture builds the temp file name
                ' from it.
                tabPic1.DateiEndung = File_GetExt(tabPic1.url)

                tabPic.Insert()
            End If

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Turns one document element into a row; a duplicate url in the same response only gets its
    ''' empty description filled in.
    ''' </summary>
    Private Function SaveToArtikelOMD_Documents(artOMD As Tab_ArtikelOMD, nodeBas As Xml.XmlNode) As pnToolsResult
        Dim Res = New pnToolsResult

        Try
            Dim tabDoc As New Tab_ArtikelOMDDocuments

            For Each x As Xml.XmlNode In nodeBas.ChildNodes
                Select Case x.Name
                    Case "url"
                        tabDoc.url = x.InnerText
                    Case "urlThumbnail"
                        tabDoc.urlThumbnail = x.InnerText
                    Case "type"
                        tabDoc.type = x.InnerText
                    Case "substituteId"
                        tabDoc.substituteId = c_bool(x.InnerText)
                    Case "description"
                        tabDoc.description = x.InnerText
                    Case "sortOrder"
                        tabDoc.sortOrder = c_int(x.InnerText)
                    Case "size"
                        tabDoc.size = c_int(x.InnerText)
                    Case "filename"
                        tabDoc.filename = x.InnerText
                End Select
            Next

            Dim tab1 As New Tab_ArtikelOMDDocuments(artOMD.IdentNr, tabDoc.url)

            If tab1.NoMatch Then
                tab1 = tabDoc
                tab1.GUID = GUID_Create()
                tab1.IdentNr = artOMD.IdentNr
                tab1.OMDTime = Date.Now
                tab1.DateiEndung = File_GetExt(tab1.url)
                ' An empty description falls back to the type description, which OMD_GetDocument
                ' also uses as index text.
                If Len(tab1.description) = 0 Then tab1.description = tab1.TypeBeschreibung

                tab1.Insert()
            Else
                If Len(tab1.description) = 0 Then
                    tab1.description = tab1.TypeBeschreibung
                    tab1.Update()
                End If
            End If


        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try

        Return Res
    End Function

    ''' <summary>
    ''' GET request against the data endpoint with the bearer token; on status 200 the body is
    ''' returned in sRetJson and written to a temp file. Res.isOK is not set here, so callers test
    ''' the length of sRetJson.
    ''' </summary>
    Function getData(sArtikelNr As String, sDatapackage As String, sConsumerID As String, sFileAdd As String, ByRef sRetJson As String) As pnToolsResult
        Dim Res As New pnToolsResult
        Try
            ' The "|" between the data packages is not allowed in a file name.
            Dim sZFile As String = cEinst.PathTemp & "OMD_Daten_" & Replace(sFileAdd, "|", "_") & ".json"

            ' Temp name from the suffix, e.g. "basic|prices" gives "OMD_Daten_basic_prices.json".
            Dim isOK = False

            Dim _APIUrl As String = mURLData & "/bySupplierPID"

            Dim _client As RestClient = New RestClient(_APIUrl)
            Dim _request = New RestRequest(Method.GET)
            _request.AddHeader("authorization", "Bearer " & mToken)
            _request.AddHeader("cache-control", "no-cache")

            _request.AddParameter("supplierPid", sArtikelNr)
            _request.AddParameter("datapackage", sDatapackage)

            ' A non-empty customer number counts as True; an empty one leaves the parameter out.
            If Len(sConsumerID) Then      ' "customerId"
                _request.AddParameter("customerId", sConsumerID)
            End If

            Dim resHttp As IRestResponse = _client.Execute(_request)

            ' Only 200 counts as success; any other status leaves sRetJson as the caller passed it
            ' and puts the status in ErrorMsg.
            If (resHttp.StatusCode = 200) Then

                sRetJson = resHttp.Content

                File_WriteAllText(sZFile, sRetJson, False)

                isOK = True
            Else
                Res.ErrorMsg = resHttp.StatusCode & " " & resHttp.StatusDescription
            End If

            Debug_InfoText = "getData " & sFileAdd & "Statuscode: " & resHttp.StatusCode & " " & resHttp.StatusDescription & " Response-Len: " & Len(sRetJson) & vbCrLf & Debug_InfoText
        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
            Res.ErrorMsg = ex.Message

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' GET download with bearer token and optional customerId; on status 200 the raw response bytes
    ''' are written to sZFile.
    ''' </summary>
    Public Function File_Download1(sURL As String, sConsumerID As String, sZFile As String) As pnToolsResult
        Dim Res As New pnToolsResult
        Try

            Dim _client As RestClient = New RestClient(sURL)
            Dim _request = New RestRequest(Method.GET)
            _request.AddHeader("authorization", "Bearer " & mToken)

            _request.AddHeader("cache-control", "no-cache")

            If Len(sConsumerID) Then      ' "customerId"
                _request.AddParameter("customerId", sConsumerID)
            End If

            Dim Data As String = ""

            Dim resHttp As IRestResponse = _client.Execute(_request)

            If (resHttp.StatusCode = 200) Then
                File_Write(sZFile, resHttp.RawBytes)
            Else
                Res.ErrorMsg = resHttp.StatusCode & " " & resHttp.StatusDescription
            End If

            Debug_InfoText = "DownloadFile Statuscode: " & resHttp.StatusCode & " " & sZFile
        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
            Res.ErrorMsg = ex.Message

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Plain download through My.Computer.Network.DownloadFile, without extra headers.
    ''' </summary>
    Public Function File_Download2(sURL As String, sConsumerID As String, sZFile As String) As pnToolsResult
        Dim Res As New pnToolsResult
        Try

            ' Deleting first means a leftover file from an earlier run can't pass the File_isExist
            ' check made by the callers.
            File_Delete(sZFile)

            My.Computer.Network.DownloadFile(sURL, sZFile)
        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
            Res.ErrorMsg = ex.Message

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Sets mURLToken and mURLData on this instance to literal endpoints and fills local
    ''' credentials, but sends no request; later calls of this instance use these endpoints until an
    ''' entry point sets them again.
    ''' </summary>
    Public Sub omdTest()

        Try

            ' rest client der c# lib in vb.net:
            'https://github.com/restsharp/RestSharp/wiki/Making-a-REST-request#


            Dim sGrantType As String = ""
            Dim sClient_id As String = ""
            Dim sClient_secret As String = ""
            Dim sKundenID As String = ""

            Dim sZFileToken As String = cEinst.PathTemp & "OMD_Token.json"
            Dim sZFileData As String = cEinst.PathTemp & "OMD_Daten.json"

            Dim sArtikelNr As String = ""
            Dim sNur As String = "{basic,additional,prices,descriptions,logistics,sparepartlists,pictures,documents}"
            sNur = "datapackage=descriptions"

            Dim wer As String = "PJ"

            Dim sConsumerID As String = ""

            ' wer is fixed just above, so only the first branch runs.
            If wer = "PJ" Then
                mURLToken = "https://api.supplier.example/api/openmaster/token"
                mURLData = "https://api.supplier.example/api/openmaster/bySupplierPID"

                sGrantType = "client_credentials"
                sClient_id = "<PJ_CLIENT_ID>"
                sClient_secret = "<PJ_CLIENT_SECRET>"
                sKundenID = "<PJ_CLIENT_ID>"

                sConsumerID = "<PJ_CUSTOMER_ID>"
                sArtikelNr = "S01VSY1060WE"

            ElseIf wer = "GC" Then
                mURLToken = "https://api.distributors-network.com/omd/authentication/getAuthToken"
                mURLData = "https://api.distributors-network.com/omd/v1.0/product/bySupplierPID"

                sGrantType = "client_credentials"
                sClient_id = "<GC_CLIENT_ID>"
                sClient_secret = "<GC_CLIENT_SECRET>"
                sKundenID = "<GC_CONSUMER_ID>"

                sConsumerID = "<GC_CUSTOMER_ID>"
                sArtikelNr = "SUBW255"

            End If


            Debug_InfoText = "omdTest " & Date.Now.ToString

        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
        End Try
    End Sub

    ''' <summary>
    ''' Token cache in Tab_Stdrdwerte, keyed by supplier and user, e.g. supplier "12" and user "abc"
    ''' give "OMD12_abc_T" for the encrypted token and "OMD12_abc_AT" for its expiry.
    ''' </summary>
    Function getToken(sLFNr As String, sClient_id As String, sClient_secret As String, sUsername As String, sPassword As String, ByRef sRetToken As String) As pnToolsResult
        Dim Res As New pnToolsResult
        sRetToken = ""
        Try
            Dim isOK = False
            Dim sUser As String

            '' Steht fest ob token-anfragen oder token-refresh

            If Len(sUsername) Then
                ' The username identifies the cache entry when one is given, otherwise the client
                ' id does.
                sUser = sUsername
            Else
                sUser = sClient_id
            End If

            Dim sKey1 As String = "OMD" & sLFNr & "_" & sUser & "_T"
            Dim sKey2 As String = "OMD" & sLFNr & "_" & sUser & "_RT"
            Dim sKey3 As String = "OMD" & sLFNr & "_" & sUser & "_AT"

            ' With a cached token, a new one is requested only once the stored expiry is in the
            ' past; without one, a request is always made.
            Dim sToken As String = str_Entschluesseln(Tab_Stdrdwerte.getWert(sKey1), KriptKey)
            If Len(sToken) Then
                Dim dAblauf As Date = c_Date(Tab_Stdrdwerte.getWert(sKey3))
                If dAblauf < Date.Now Then
                    isOK = True
                End If
            Else
                isOK = True
            End If

            'TEST
            isOK = True

            If isOK Then
                Dim sRetExpTim As String = ""

                ' getTokenU clears sToken before its request, so a failed request returns an empty
                ' token and the cache is left as it was.
                Res = getTokenU(sClient_id, sClient_secret, sUsername, sPassword, sRetExpTim, sToken)
                If Len(sToken) Then

                    Tab_Stdrdwerte.setWert(sKey1, str_Verschluesseln(sToken, KriptKey))

                    ' Expiry is shortened by 300 seconds, e.g. expires_in "3600" gives now plus
                    ' 3300 seconds.
                    Dim dAblaufAT As Date = Date.Now.AddSeconds(c_lng(sRetExpTim) - 300)
                    Tab_Stdrdwerte.setWert(sKey3, Format_DateTime(dAblaufAT))

                End If
            End If

            sRetToken = sToken

        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
            Res.ErrorMsg = ex.Message

        End Try
        Return Res
    End Function

    ''' <summary>
    ''' Client-credentials POST to mURLToken; the JSON reply is written to OMD_Token.json and
    ''' access_token and expires_in are read from it.
    ''' </summary>
    Function getTokenU(sClient_id As String, sClient_secret As String, sUsername As String, sPassword As String, ByRef sRetExpires_in As String, ByRef sRetToken As String) As pnToolsResult

        Dim Res As New pnToolsResult
        sRetToken = ""

        Try
            Dim sZFileToken As String = cEinst.PathTemp & "OMD_Token.json"

            Dim sGrantType As String = "client_credentials"


            Dim Data As String = ""
            Dim isOK = False

            Dim Status As String = ""

            ' Sets TLS 1.2 for the whole process through ServicePointManager, which also applies
            ' to later connections.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim _client As RestClient = New RestClient(mURLToken)
            Dim _request = New RestRequest(Method.POST)
            _request.AddHeader("cache-control", "no-cache")
            _request.AddHeader("content-type", "application/x-www-form-urlencoded")
            Dim body = "grant_type=" & sGrantType & "&client_id=" & sClient_id & "&client_secret=" & sClient_secret
            ' Username and password are appended only when given, which in the shown callers is
            ' the group branch.
            If Len(sUsername) Then
                body &= "&username=" & sUsername & "&password=" & sPassword
            End If
            _request.AddParameter("application/x-www-form-urlencoded", body, ParameterType.RequestBody)


            Dim resHttp As IRestResponse = _client.Execute(_request)

            Status = resHttp.StatusCode
            If Status = 200 Then
                Data = resHttp.Content

                File_WriteAllText(sZFileToken, Data, False)

                isOK = True
            Else
                Res.isOK = False
                Res.ErrorMsg = "GetToken " & Status & " " & resHttp.StatusDescription
            End If

            Debug_InfoText = "getToken Statuscode: " & Status & " " & resHttp.StatusDescription & vbCrLf & Debug_InfoText

            If isOK Then
                ' A reply without access_token or expires_in makes GetValue return Nothing, so
                ' ToString raises; the catch records the message, and the token may already be set
                ' while the expiry is left empty.
                Dim sTok = JObject.Parse(resHttp.Content)

                sRetToken = sTok.GetValue("access_token").ToString
                sRetExpires_in = sTok.GetValue("expires_in").ToString

            End If

        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
            Res.ErrorMsg = ex.Message

        End Try
        Return Res

    End Function

    ''' <summary>
    ''' Same token request without username, returning the token string directly or an empty string
    ''' on any failure; no result object is kept.
    ''' </summary>
    Function getToken_Refresh(sClient_id As String, sClient_secret As String) As String


        getToken_Refresh = ""
        Try
            Dim sZFileToken As String = cEinst.PathTemp & "OMD_Token.json"

            Dim sGrantType As String = "client_credentials"


            Dim Data As String = ""
            Dim isOK = False

            Dim Status As String = ""

            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim _client As RestClient = New RestClient(mURLToken)
            Dim _request = New RestRequest(Method.POST)
            _request.AddHeader("cache-control", "no-cache")
            _request.AddHeader("content-type", "application/x-www-form-urlencoded")
            Dim body = "grant_type=" & sGrantType & "&client_id=" & sClient_id & "&client_secret=" & sClient_secret
            _request.AddParameter("application/x-www-form-urlencoded", body, ParameterType.RequestBody)


            Dim resHttp As IRestResponse = _client.Execute(_request)

            Status = resHttp.StatusCode
            If Status = 200 Then
                Data = resHttp.Content

                File_WriteAllText(sZFileToken, Data, False)

                isOK = True
            Else

            End If

            Debug_InfoText = "getToken Statuscode: " & Status & " " & resHttp.StatusDescription & vbCrLf & Debug_InfoText

            If isOK Then
                Dim sToken As JObject = JObject.Parse(resHttp.Content)

                getToken_Refresh = sToken.GetValue("access_token").ToString

            End If

        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
        End Try

    End Function

    ''' <summary>
    ''' Standalone request against literal endpoints that never touches mURLToken or mURLData; it
    ''' gets a token, then asks for data and writes both replies to temp files.
    ''' </summary>
    Public Sub omdTest_GC()

        Try

            Dim sURL_Token As String = ""
            Dim sURL_Data As String = ""
            Dim sGrantType As String = ""
            Dim sClient_id As String = ""
            Dim sClient_secret As String = ""
            Dim sConsumerID As String = ""

            Dim sZFileToken As String = cEinst.PathTemp & "OMD_Token.json"
            Dim sZFileData As String = cEinst.PathTemp & "OMD_Daten.json"

            Dim sArtikelNr As String = ""
            Dim sNur As String = "basic|additional|prices"
            sNur = "datapackage=basic"

            sURL_Token = "https://api.distributors-network.com/omd/authentication/getAuthToken"
            sURL_Data = "https://api.distributors-network.com/omd/v1.0/product/bySupplierPID"
            sConsumerID = "<GC_CONSUMER_ID>"
            sArtikelNr = "SUBW255"

            Dim sSecret As String = "<GC_CLIENT_SECRET>"

            Dim Data As String = ""
            Dim isOK = False

            Dim Status As String = ""

            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim _client As RestClient = New RestClient("https://api.distributors-network.com/omd/authentication/getAuthToken")
            Dim _request = New RestRequest(Method.POST)
            _request.AddHeader("cache-control", "no-cache")
            _request.AddHeader("content-type", "application/x-www-form-urlencoded")
            Dim body = "grant_type=client_credentials&client_id=<GC_CLIENT_ID>&client_secret=" & sSecret
            _request.AddParameter("application/x-www-form-urlencoded", body, ParameterType.RequestBody)


            Dim resHttp As IRestResponse = _client.Execute(_request)

            Status = resHttp.StatusCode
            ' On any other status only the debug line below records the failure, and the data
            ' request is skipped.
            If Status = 200 Then
                Data = resHttp.Content

                File_WriteAllText(sZFileToken, Data, False)

                isOK = True
            Else

            End If

            Debug_InfoText = "Statuscode: " & Status & " " & resHttp.StatusDescription & vbCrLf & Debug_InfoText

            If isOK Then
                Dim sToken As JObject = JObject.Parse(resHttp.Content)

                Dim access_token As String = sToken.GetValue("access_token").ToString

                ' request: OMD-Data
                ' mit addParameter geht es nicht. encoding! 
                ' geht so:
                sURL_Data = sURL_Data & "?supplierPid=" & sArtikelNr & "&" & sNur & "&customerId=" & sConsumerID

                ' The query is joined by hand, so article number, package and customer id must not
                ' need URL escaping.
                _client = New RestClient(sURL_Data)
                _request = New RestRequest(Method.GET)
                _request.AddHeader("authorization", "Bearer " & access_token)
                _request.AddHeader("cache-control", "no-cache")

                resHttp = _client.Execute(_request)
                Status = resHttp.StatusCode
                If Status = 200 Then
                    Data = resHttp.Content

                    File_WriteAllText(sZFileData, Data, False)

                    isOK = True
                Else
                    Debug_InfoText = "Statuscode: " & Status & " " & resHttp.StatusDescription & vbCrLf & Debug_InfoText
                End If
            End If
        Catch ex As Exception
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText
        End Try
    End Sub

    ''' <summary>
    ''' Copies the saved OMD row into the article: new articles get group "OMD", texts, prices and
    ''' PE and VPE of 1; existing ones keep their texts, PE, VPE and markup, and only their prices
    ''' are recalculated.
    ''' </summary>
    Function Copy_OMD2Artikel(sIdentNr) As pnToolsResult
        Dim Res As New pnToolsResult
        Try
            Dim tabOMD = New Tab_ArtikelOMD(sIdentNr)

            If Not tabOMD.NoMatch Then
                Dim tab = New Tab_Artikel(sIdentNr)

                ' Set before the branch, so these fields change for new and existing articles
                ' alike.
                tab.LfKennz = tabOMD.LfKennz
                tab.ArtikelNr = tabOMD.supplierPid

                If tab.NoMatch Then
                    tab.Grp = "OMD"
                    tab.Kurztext1 = tabOMD.des_shorttext1
                    tab.Kurztext2 = tabOMD.des_shorttext2
                    tab.Langtext = tabOMD.des_productDescr
                    ' When both short texts are empty, the basic short description is handed to
                    ' str_VorneTeilen with width 40 for each of the two lines.
                    If Len(tab.Kurztext1 & tab.Kurztext2) = 0 Then
                        Dim sKText As String = tabOMD.bas_productShortDescr
                        tab.Kurztext1 = str_VorneTeilen(sKText, 40)
                        tab.Kurztext2 = str_VorneTeilen(sKText, 40)
                    End If

                    tab.BruttoPreis = tabOMD.pri_listPrice
                    tab.NettoPreis = tabOMD.pri_netPrice
                    ' Discount follows from list and net price, e.g. through r_rabattsatz for 100
                    ' and 80.
                    tab.Rabatt = r_rabattsatz(tab.BruttoPreis, tab.NettoPreis)

                    tab.PE = 1
                    tab.VPE = 1
                    ' Purchase price from the net price and the units just set, and the selling
                    ' price VK2 from that plus the markup taken from the standard value
                    ' "NettoZuschlag".
                    tab.EK = r_Netto2EK(tab.NettoPreis, tab.PE, tab.VPE)
                    tab.Aufschlag = c_dbl(Tab_Stdrdwerte.getWert("NettoZuschlag"))
                    tab.VK2 = r_VK(tab.EK, tab.Aufschlag)

                Else
                    tab.BruttoPreis = tabOMD.pri_listPrice
                    tab.NettoPreis = tabOMD.pri_netPrice
                    tab.Rabatt = r_rabattsatz(tab.BruttoPreis, tab.NettoPreis)

                    ' Uses the article's stored PE, VPE and Aufschlag, so only price changes carry
                    ' over.
                    tab.EK = r_Netto2EK(tab.NettoPreis, tab.PE, tab.VPE)
                    tab.VK2 = r_VK(tab.EK, tab.Aufschlag)

                End If

                ' VAT rate from standard value "MwSt2", applied to VK2 by the same r_VK call that
                ' adds the markup.
                Dim Mwst As Double = c_dbl(Tab_Stdrdwerte.getWert("MwSt2"))
                tab.VKInclMwSt = r_VK(tab.VK2, Mwst)

                tab.KzKasse = True
                tab.Stand = Date.Today

                ' NoMatch still reflects the lookup in the constructor, so a new article is
                ' inserted once.
                If tab.NoMatch Then
                    tab.Insert()
                Else
                    tab.Update()
                End If

            End If

        Catch ex As Exception
            Res.ErrorMsg = ex.Message
            Debug_InfoText = ex.Message & vbCrLf & Debug_InfoText

        End Try
        Return Res
    End Function


End Class
