' Stand-in for sevSoft's DTA library (class BlzItem): the bank-code lookup and German IBAN
' calculation that Cmd01_SEPA calls. Bank data: blz.txt beside this file (BLZ;Name;BIC), embedded
' into PNTools.exe as resource "sevSoft.blz.txt". IBAN check digits (ISO 7064 mod 97-10) by IbanNet.
' ErrCode: 0 OK, 1 unknown bank code, 2 account number that can't be one.
Imports IbanNet.Builders
Imports IbanNet.Registry

Namespace Global.sevSoft.DTA

    Public Class BlzItem
        Public Property IsValid As Boolean
        Public Property Name As String = ""
        Public Property BIC As String = ""
        Public Property IBAN As String = ""
        Public Property ErrCode As Integer
        Private ReadOnly sBLZ As String

        Public Sub New(BLZ As String)
            sBLZ = Trim(BLZ)
            Using rdr As New IO.StreamReader(GetType(BlzItem).Assembly.GetManifestResourceStream("sevSoft.blz.txt"), Text.Encoding.UTF8)
                Do While rdr.Peek() >= 0
                    Dim f = rdr.ReadLine().Split(";"c)
                    If f.Length = 3 AndAlso f(0) = sBLZ Then
                        Name = f(1) : BIC = f(2) : IsValid = True
                        Exit Do
                    End If
                Loop
            End Using
            If Not IsValid Then ErrCode = 1
        End Sub

        Public Function CalcIBAN(Konto As String) As Boolean
            IBAN = ""
            If Not IsValid Then ErrCode = 1 : Return False
            Konto = Trim(Konto)
            If Konto = "" OrElse Konto.Length > 10 OrElse Konto Like "*[!0-9]*" OrElse CLng(Konto) = 0 Then ErrCode = 2 : Return False
            IBAN = New IbanBuilder().WithCountry("DE", IbanRegistry.Default).WithBankIdentifier(sBLZ).WithBankAccountNumber(Konto, True).Build()
            ErrCode = 0
            Return True
        End Function
    End Class

End Namespace
