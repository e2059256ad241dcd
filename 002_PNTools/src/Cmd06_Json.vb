' Converts a JSON file into an XML file with Newtonsoft.Json and returns True on success, with the
' outcome also stored in Res.
Imports Newtonsoft.Json

Public Class Cmd06_Json


    Public Property Res As pnToolsResult = New pnToolsResult

    Public Function Json_2Xml(sFileJson As String, sFileXml As String, sRoot As String) As Boolean
        Json_2Xml = False
        Try
            msgInfo("RTF_2PlainText ...")

            Dim sInhalt = File_ReadAllText(sFileJson)
            ' DeserializeXNode places the JSON content under a root element named sRoot.
            Dim sXml = JsonConvert.DeserializeXNode(sInhalt, sRoot).ToString
            File_WriteAllText(sFileXml, sXml, True)

            Json_2Xml = True
            Res.par0 = "OK"

        Catch ex As Exception
            Res.par0 = "Error"
            Res.par1 = ex.Message
        End Try
    End Function

End Class
