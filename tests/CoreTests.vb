Imports System.Diagnostics

''' <summary>RTF, Json, the "nicht unterstützt!" answers and the window, through Cmd00_Start as the form calls it.</summary>
Public Class CoreTests
    ''' <summary>
    ''' A minimal RTF document. The bold switch around Welt must vanish from the output, and each
    ''' \par ends a line.
    ''' </summary>
    Private Const Rtf As String = "{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0 Hallo \b Welt\b0\par Zeile 2\par}"

    <Fact>
    Public Sub RTF_2PlainText_WritesTheLines()
        File.WriteAllText(BaseDir & "a.rtf", Rtf)
        Dim r = RunJob("RTF", "RTF_2PlainText", BaseDir & "a.rtf", BaseDir & "a.txt")
        Assert.Equal("OK", r(0))
        ' TrimEnd makes any line break after the last paragraph irrelevant, so only the two lines
        ' are compared.
        Assert.Equal("Hallo Welt" & vbCrLf & "Zeile 2", File.ReadAllText(BaseDir & "a.txt").TrimEnd())
    End Sub

    <Fact>
    Public Sub RTF_2AccHTMLPlainText_WritesOneDivALine()
        File.WriteAllText(BaseDir & "b.rtf", Rtf)
        Dim r = RunJob("RTF", "RTF_2AccHTMLPlainText", BaseDir & "b.rtf", BaseDir & "b.txt")
        Assert.Equal("OK", r(0))
        Assert.StartsWith("<div>Hallo Welt</div>" & vbCrLf & "<div>Zeile 2</div>", File.ReadAllText(BaseDir & "b.txt"))
        ' The second input checks escaping: <, & and > in the text must come out as HTML entities
        ' inside the div.
        File.WriteAllText(BaseDir & "b2.rtf", "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 a < b & c > d\par}")
        RunJob("RTF", "RTF_2AccHTMLPlainText", BaseDir & "b2.rtf", BaseDir & "b2.txt")
        Assert.StartsWith("<div>a &lt; b &amp; c &gt; d</div>", File.ReadAllText(BaseDir & "b2.txt"))
    End Sub

    <Fact>
    Public Sub Json_2Xml_WritesTheXmlUnderTheRoot_AndReportsBadJson()
        ' Pos is an array of two objects, so the XML must repeat a Pos element for each entry,
        ' each holding its own a element.
        File.WriteAllText(BaseDir & "c.json", "{""Nr"":7,""Name"":""Müller"",""Pos"":[{""a"":1},{""a"":2}]}")
        Dim r = RunJob("Json", "Json_2Xml", BaseDir & "c.json", BaseDir & "c.xml", "Daten")
        Assert.Equal("OK", r(0))
        Dim x = XDocument.Load(BaseDir & "c.xml").Root
        Assert.Equal("Daten", x.Name.LocalName)
        Assert.Equal("Müller", x.Element("Name").Value)
        Assert.Equal({"1", "2"}, x.Elements("Pos").Select(Function(e) e.Element("a").Value).ToArray())

        ' Truncated JSON must answer Error in field 0 instead of ending the run with an exception.
        File.WriteAllText(BaseDir & "d.json", "{""Nr"":")
        Assert.Equal("Error", RunJob("Json", "Json_2Xml", BaseDir & "d.json", BaseDir & "d.xml", "Daten")(0))
    End Sub

    <Fact>
    Public Sub UnsupportedActions_AnswerNichtUnterstuetzt()
        ' A known group with an unknown action answers the message in field 6. An unknown group
        ' writes no response at all, so RunJob returns Nothing.
        Assert.Equal("Craftnote_Sync nicht unterstützt!", RunJob("Craftnote", "Craftnote_Sync")(6))
        Assert.Equal("BMP_Drehen nicht unterstützt!", RunJob("BMP", "BMP_Drehen")(6))
        Assert.Null(RunJob("Unbekannt", "Irgendwas"))
    End Sub

    ''' <summary>
    ''' Starts the built program under mono with the request as one quoted argument. MONO_IOMAP=all
    ''' lets Mono match paths regardless of case and slash direction.
    ''' </summary>
    Private Function StartProgram(sArg As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.GetDirectoryName(GetType(CoreTests).Assembly.Location) & "/PNTools.exe"" """ & sArg & """")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub Program_RunsTheRequestWritesTheResponseAndExits()
        File.WriteAllText(BaseDir & "e.json", "{""a"":1}")
        Dim sRequest As String = BaseDir & "Temp/RequestWindow.txt"
        File.WriteAllText(sRequest, RequestText("Json", "Json_2Xml", {BaseDir & "e.json", BaseDir & "e.xml", "r"}))
        Using p = StartProgram(sRequest)
            ' Waits up to 60 seconds. A run with a job must close by itself and leave the response
            ' file, named with Response in place of Request, in the Temp folder.
            Assert.True(p.WaitForExit(60000), "the program did not exit")
        End Using
        Assert.StartsWith("OK|", File.ReadAllText(BaseDir & "Temp/ResponseWindow.txt"))
        Assert.Equal("<r><a>1</a></r>", XDocument.Load(BaseDir & "e.xml").ToString(SaveOptions.DisableFormatting))
    End Sub

    <Fact>
    Public Sub Program_StaysOpenForDebugAndGroupTest()
        Dim sRequest As String = BaseDir & "Temp/RequestTest.txt"
        File.WriteAllText(sRequest, RequestText("Test", "FTP_Dir", {}))
        ' Both the Debug argument and a request of group Test must keep the process alive past 8
        ' seconds. Kill ends it so the loop can go on, and no response for the Test request may
        ' appear.
        For Each sArg In {"Debug", sRequest}
            Using p = StartProgram(sArg)
                Assert.False(p.WaitForExit(8000), sArg & ": the program did not stay open")
                p.Kill()
            End Using
        Next
        Assert.False(File.Exists(BaseDir & "Temp/ResponseTest.txt"))
    End Sub
End Class
