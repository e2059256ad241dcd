''' <summary>
''' Reads typed values out of XML nodes and formats dates, times and numbers as text for XML.
''' XML_GetRootNode turns an XML string into the node the readers start from. Each getChildNode_*
''' reader finds its element through getChildNode, which returns the first direct child with an
''' exact name, and then converts that element's text. A missing element or a caught exception
''' yields a fixed default (empty string, 1900-01-01, False or 0) instead of an error.
''' </summary>
Module modXmlHelper
    Public Function XML_GetRootNode(xml As String, sRootname As String) As System.Xml.XmlNode
        'Liefert Knoten nach Namen sRootname
        Dim XMLDoc As System.Xml.XmlDocument
        Dim NodeRes As System.Xml.XmlNode = Nothing
        Dim childnode As System.Xml.XmlNode
        Dim Nodename As String

        Try
            XMLDoc = New System.Xml.XmlDocument
            ' On a parse error the search is skipped, the message is prepended to Debug_InfoText
            ' and Nothing is returned.
            XMLDoc.LoadXml(xml)

            If Not IsNothing(XMLDoc) Then
                ' Only top-level children of the document are compared, by full name including any
                ' prefix, and the loop does not stop at a match, so the last match wins.
                For Each childnode In XMLDoc.ChildNodes
                    Nodename = childnode.Name
                    If Nodename = sRootname Then
                        NodeRes = childnode
                    Else

                    End If
                Next
            Else

            End If


        Catch ex As Exception
            Debug_InfoText = ex.Message & vbNewLine & Debug_InfoText
        End Try

        Return NodeRes
    End Function

    Public Function getChildNode(node As System.Xml.XmlNode, sName As String) As System.Xml.XmlNode
        Dim Ergebnis As System.Xml.XmlNode = Nothing
        Dim childnode As System.Xml.XmlNode
        Dim Nodename As String

        Try
            ' Compares Name case-sensitively and stops at the first match; a Nothing node throws
            ' inside the Try and also yields Nothing.
            For Each childnode In node.ChildNodes
                Nodename = childnode.Name
                If Nodename = sName Then
                    Ergebnis = childnode
                    Exit For
                End If
            Next
            Return Ergebnis
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Function getChildNode_str(node As System.Xml.XmlNode, sName As String) As String
        Dim Ergebnis As System.Xml.XmlNode
        getChildNode_str = ""
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                getChildNode_str = Ergebnis.InnerText
                ' Maps U+0080, the position of the euro sign in Windows-1252, to a real euro sign.
                getChildNode_str = Replace(getChildNode_str, ChrW(&H80), "€")
            End If
            Return getChildNode_str
        Catch ex As Exception

        End Try
    End Function
    Public Function getChildNode_InnerXML(node As System.Xml.XmlNode, sName As String) As String
        Dim Ergebnis As System.Xml.XmlNode
        getChildNode_InnerXML = ""
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                getChildNode_InnerXML = Ergebnis.InnerXml

            End If
            Return getChildNode_InnerXML
        Catch ex As Exception

        End Try
    End Function
    Public Function getChildNode_dateStr(node As System.Xml.XmlNode, sName As String) As String
        Dim Dt As Date
        getChildNode_dateStr = ""
        Try
            Dt = getChildNode_date(node, sName)
            If Not (Dt = NULL_DATE) Then
                getChildNode_dateStr = c_str(Dt)
            End If
            Return getChildNode_dateStr
        Catch ex As Exception

        End Try
    End Function

    Public Function getChildNode_date(node As System.Xml.XmlNode, sName As String) As Date
        Dim Ergebnis As System.Xml.XmlNode
        Dim str As String
        Dim iLen As Integer
        getChildNode_date = New DateTime(1900, 1, 1)
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                str = Ergebnis.InnerText
                iLen = Len(str)
                If Not (iLen = 0) Then
                    ' For "/Date(1500000000000)/" the bracket is at position 20, so Mid takes the
                    ' 13 characters from position 7, right after the six-character "/Date("
                    ' prefix.
                    If str Like "/Date(*" Then
                        Dim posBracket As Integer = InStr(str, ")")
                        Dim Txt As String = Mid(str, 7, posBracket - 7)
                        Dim millis As Long = c_lng(Txt)
                        ' The number counts milliseconds since 1970-01-01.
                        getChildNode_date = New DateTime(1970, 1, 1).AddMilliseconds(millis)
                        ' Results after the year 2100 fall back to the default used for missing or
                        ' empty elements.
                        If getChildNode_date > New Date(2100, 1, 1) Then
                            getChildNode_date = New Date(1900, 1, 1)
                        End If
                    Else
                        ' Removing Z keeps Date.Parse from converting UTC to local time, so clock
                        ' values come back as written; unparseable text throws and the default is
                        ' returned.
                        str = str.Replace("Z", "")
                        getChildNode_date = Date.Parse(str)
                    End If
                End If
            End If
            Return getChildNode_date
        Catch ex As Exception

        End Try
    End Function

    Public Function getChildNode_time(node As System.Xml.XmlNode, sName As String) As Date
        Dim Ergebnis As System.Xml.XmlNode
        Dim str As String
        Dim iLen As Integer
        getChildNode_time = New DateTime(1900, 1, 1)
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                str = Ergebnis.InnerText
                iLen = Len(str)
                If Not (iLen = 0) Then
                    ' Fields are read at fixed positions, so each needs two digits: PT09H45M00S
                    ' gives 09 from position 3, 45 from 6 and 00 from 9. Text not matching the
                    ' pattern keeps the default.
                    If str Like "PT*H*M*S" Then
                        'PT09H45M00S
                        Dim Stunden As Integer = c_int(Mid(str, 3, 2))
                        Dim Minuten As Integer = c_int(Mid(str, 6, 2))
                        Dim Sekunden As Integer = c_int(Mid(str, 9, 2))

                        getChildNode_time = New DateTime(1900, 1, 1, Stunden, Minuten, Sekunden)
                        getChildNode_time = c_Time(getChildNode_time).Value
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return getChildNode_time
    End Function
    Public Function getChildNode_bool(node As System.Xml.XmlNode, sName As String) As Boolean
        Dim Ergebnis As System.Xml.XmlNode
        getChildNode_bool = False
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                ' A missing element gives False, and an exception leads to Return Nothing, which
                ' is also False for a Boolean; the int and dbl readers below behave the same way
                ' with 0.
                getChildNode_bool = c_bool(Ergebnis.InnerText)
            End If
            Return getChildNode_bool
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Function getChildNode_int(node As System.Xml.XmlNode, sName As String) As Integer
        Dim Ergebnis As System.Xml.XmlNode
        getChildNode_int = 0
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                getChildNode_int = c_int(Ergebnis.InnerText)
            End If
            Return getChildNode_int
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    Public Function getChildNode_dbl(node As System.Xml.XmlNode, sName As String) As Double
        Dim Ergebnis As System.Xml.XmlNode
        getChildNode_dbl = 0
        Try
            Ergebnis = getChildNode(node, sName)
            If Not IsNothing(Ergebnis) Then
                getChildNode_dbl = c_dbl(Ergebnis.InnerText)
            End If
            Return getChildNode_dbl
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Function c_SAPDateTime(d As Date) As String
        ' On Error Resume Next makes a failing step return Nothing instead of throwing; seconds
        ' are dropped, giving the form yyyy-MM-ddTHH:mm.
        On Error Resume Next
        Return d.ToString("yyyy-MM-dd") & "T" & d.ToString("HH:mm")
    End Function

    Public Function c_SAPTime(d As Date) As String
        On Error Resume Next
        ' A time of 9:45 becomes PT09H45M, with no seconds part.
        Return "PT" & d.ToString("HH") & "H" & d.ToString("mm") & "M"
    End Function
    Public Function c_SAPDbl(d As Double, iNK As Integer) As String
        On Error Resume Next
        ' After runden(d, iNK), commas in the c_str text become dots, so 3,5 from a comma-decimal
        ' culture is written 3.5.
        d = runden(d, iNK)
        Dim str As String = c_str(d)
        Return Replace(str, ",", ".")
    End Function

End Module
