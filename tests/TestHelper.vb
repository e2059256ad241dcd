Imports MySql.Data.MySqlClient
Imports Xunit.Abstractions

<Assembly: TestCollectionOrderer("PNTools.Tests.UploadFirst", "PNTools.Tests")>

''' <summary>
''' Runs one job the way the program does: a request file in a fresh base folder, cEinst read from
''' it, Cmd00_Start.Start(cEinst.FileArgs), then the response file read back. hw2000.ini in
''' ProgramDir points at MariaDB on 127.0.0.1 (started by test.sh).
''' </summary>
Public Module TestHelper
    Public ReadOnly BaseDir As String = Path.Combine(Path.GetTempPath(), "pntools-test", Guid.NewGuid().ToString("N")) & "/"
    Public ReadOnly ProgramDir As String = BaseDir & "Handwerk/"
    Public ReadOnly DataDir As String = BaseDir & "Daten/"
    Public Const ConnStr As String = "server=127.0.0.1;port=3306;user=pntools;pwd=pntest;database="
    Private iRequest As Integer = 0

    Sub New()
        Directory.CreateDirectory(BaseDir & "Temp")
        Directory.CreateDirectory(ProgramDir)
        Directory.CreateDirectory(DataDir)
        WriteIni("")
    End Sub

    ''' <summary>Writes hw2000.ini anew; sMore is appended (e.g. an [OMD] section).</summary>
    Public Sub WriteIni(sMore As String)
        File.WriteAllText(ProgramDir & "hw2000.ini",
            "[SQLServer]" & vbLf & "Aktiviert=1" & vbLf & "Server=127.0.0.1" & vbLf & "Port=3306" & vbLf &
            "User=pntools" & vbLf & "PASSWORD=pntest" & vbLf & "[System]" & vbLf & "DatenPfad=" & DataDir & vbLf &
            "ProgrammPfad=" & ProgramDir & vbLf & sMore)
    End Sub

    ''' <summary>The request text for a job: base folder, program folder, group, action, fields.</summary>
    Public Function RequestText(sGroup As String, sAction As String, fields() As String) As String
        Return Join({BaseDir, ProgramDir, sGroup, sAction}.Concat(fields).ToArray(), "|")
    End Function

    ''' <summary>The response fields (par0|par1|par2|par3|par4|isOK|ErrorMsg), Nothing if none was written.</summary>
    Public Function RunJob(sGroup As String, sAction As String, ParamArray fields() As String) As String()
        iRequest += 1
        Dim sRequest As String = BaseDir & "Temp/Request" & iRequest & ".txt"
        Dim sText As String = RequestText(sGroup, sAction, fields)
        File.WriteAllText(sRequest, sText)
        cEinst = New Einst()
        cEinst.FileName_Request = sRequest
        cEinst.FileName_Response = Replace(sRequest, "Request", "Response")
        cEinst.Start_Read_FileArgsU(File.ReadAllText(sRequest))
        Cmd00_Start.Start(cEinst.FileArgs)
        If Not File.Exists(cEinst.FileName_Response) Then Return Nothing
        Return Split(File.ReadAllText(cEinst.FileName_Response), "|")
    End Function

    Public Sub SqlExec(sDatabase As String, sSql As String, ParamArray values() As Object)
        Using conn As New MySqlConnection(ConnStr & sDatabase), cmd As New MySqlCommand(sSql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function SqlScalar(sDatabase As String, sSql As String, ParamArray values() As Object) As Object
        Using conn As New MySqlConnection(ConnStr & sDatabase), cmd As New MySqlCommand(sSql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module

''' <summary>
''' Mono: once RestSharp's query encoding (OMD) has started System.Web, the process reads no client
''' endpoint from its .config any more. A run of the program holds one job, the test process all
''' of them, so the upload runs first.
''' </summary>
Public Class UploadFirst
    Implements ITestCollectionOrderer
    Public Function OrderTestCollections(collections As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return collections.OrderBy(Function(c) If(c.DisplayName.Contains("UploadTests"), 0, 1))
    End Function
End Class
