''' <summary>UploadWCF through Cmd00_Start against the stand-in transfer server (test.sh: 127.0.0.1:8092, folder /tmp/pntools/transfer, pnuser/pnpass).</summary>
Public Class UploadTests
    Private Const Url As String = "http://127.0.0.1:8092/TransferService.svc"
    Private Const Folder As String = "/tmp/pntools/transfer/"

    <Fact>
    Public Sub UploadWCF_StoresTheFileUnderItsName_AndRefusesAWrongPassword()
        ' 300001 random bytes, since the array bound is inclusive, from a fixed seed. The upload
        ' must reproduce them exactly.
        Dim data(300000) As Byte
        Call New Random(5).NextBytes(data)
        File.WriteAllBytes(BaseDir & "up.bin", data)
        Dim sName As String = "up_" & Guid.NewGuid().ToString("N") & ".bin"
        ' Resetting the progress value first means that reaching 100 shows this upload drove it to
        ' completion.
        ProBar1_Value = 0
        Dim r = RunJob("UploadWCF", "UploadWCF", sName, Url, "pnuser", "pnpass", BaseDir & "up.bin")
        Assert.True(r(0) = "OK", r(1))
        Assert.Equal(data, File.ReadAllBytes(Folder & sName))
        Assert.Equal(100, CInt(ProBar1_Value))

        ' A wrong password answers Error and must leave no file under the new name.
        r = RunJob("UploadWCF", "UploadWCF", "x" & sName, Url, "pnuser", "falsch", BaseDir & "up.bin")
        Assert.Equal("Error", r(0))
        Assert.False(File.Exists(Folder & "x" & sName))
    End Sub
End Class
