Imports System.Drawing

Public Class BmpPdfQrTests
    ''' <summary>
    ''' Shared by all three tests. BaseDir holds a fresh GUID for each test process, so files left
    ''' here from earlier runs never meet these tests.
    ''' </summary>
    Private Shared ReadOnly Dir As String = BaseDir & "Temp/"

    ''' <summary>
    ''' Field 5 of the response is the isOK flag as text. Shrinking by 50 percent turns 40x20 into
    ''' 20x10. A clockwise quarter turn swaps the sides to 20x40 and moves the red top-left pixel
    ''' (0,0) to the top-right corner (19,0).
    ''' </summary>
    <Fact> Public Sub Bmp_VerkleinernUndRotate90R()
        Dim sAlt = Dir & "alt.bmp"
        Using b As New Bitmap(40, 20)
            b.SetPixel(0, 0, Color.Red)
            b.Save(sAlt, Imaging.ImageFormat.Bmp)
        End Using
        Assert.Equal("True", RunJob("BMP", "BMP_FileVerkleinern", sAlt, Dir & "klein.png", "50")(5))
        Using b As New Bitmap(Dir & "klein.png")
            Assert.Equal(New Size(20, 10), b.Size)
        End Using
        Assert.Equal("True", RunJob("BMP", "BMP_FileRotate90R", sAlt, Dir & "rot.bmp")(5))
        Using b As New Bitmap(Dir & "rot.bmp")
            Assert.Equal(New Size(20, 40), b.Size)
            Assert.Equal(Color.Red.ToArgb(), b.GetPixel(19, 0).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' The bytes are attached to a one-page PDF and read back. GetAttach returns the extracted
    ''' file's path in field 2, and fields 3 to 5 must hold the attached path, the description and
    ''' True. The extracted bytes must equal the written ones.
    ''' </summary>
    <Fact> Public Sub Pdf_AddAttachThenGetAttach_AndErrors()
        Dim sPdf = Dir & "ohne.pdf", sSave = Dir & "mit.pdf", sAttach = Dir & "factur.xml"
        Dim bytes As Byte() = {60, 120, 47, 62, 0, 200, 255, 10}
        Using d As New PdfSharp.Pdf.PdfDocument()
            d.AddPage()
            d.Save(sPdf)
        End Using
        File.WriteAllBytes(sAttach, bytes)
        Dim r = RunJob("PDF", "PDF_AddAttach", sPdf, sSave, sAttach, "0", "Rechnung März")
        Assert.Equal({"True", ""}, r.Skip(5))
        r = RunJob("PDF", "PDF_GetAttach", sSave)
        Assert.Equal({sAttach, "Rechnung März", "True"}, r.Skip(3).Take(3))
        Assert.Equal(bytes, File.ReadAllBytes(r(2)))

        ' A PDF without attachments answers False with a message. A source that is no PDF (the XML
        ' file) gives the fixed error text in field 6.
        r = RunJob("PDF", "PDF_GetAttach", sPdf)
        Assert.Equal("False", r(5))
        Assert.Contains("keine Datei", r(6))
        r = RunJob("PDF", "PDF_AddAttach", sAttach, Dir & "nie.pdf", sAttach, "0", "")
        Assert.Equal({"False", "Error PDF_AddAttach()"}, r.Skip(5))
    End Sub

    <Fact> Public Sub Qr_CreateEpcCodeBmp()
        ' The EPC fields are joined by line feeds. The amount carries its currency prefix, and two
        ' fields stay empty.
        Dim sEpc = Join({"BCD", "002", "1", "SCT", "BFSWDE33BER", "Wikimedia Foerdergesellschaft", "DE33100205000001194700", "EUR123.45", "", "", "Spende fuer Wikipedia"}, vbLf)
        Dim sLog = Dir & "qr.log"
        ' Version 7: 45 modules + 2 x 4 quiet zone = 53 modules, x pixelPerModul x scale
        Assert.Equal("True", RunJob("QR", "QR_CreateEpcCodeBmp", "7", sEpc, "2", "3", Dir & "qr3.bmp", sLog)(5))
        Assert.Equal("True", RunJob("QR", "QR_CreateEpcCodeBmp", "7", sEpc, "2", "4", Dir & "qr4.bmp", sLog)(5))
        ' 53 modules x 2 pixels x scale 3 = 318, and 53 x 2 x 4 = 424, so both bitmaps must be
        ' square at these sizes.
        Using b3 As New Bitmap(Dir & "qr3.bmp"), b4 As New Bitmap(Dir & "qr4.bmp")
            Assert.Equal(New Size(318, 318), b3.Size)
            Assert.Equal(New Size(424, 424), b4.Size)
        End Using
        ' Both runs write to the same log, and each adds one line.
        Assert.Equal(2, File.ReadAllLines(sLog).Length)
    End Sub
End Class
