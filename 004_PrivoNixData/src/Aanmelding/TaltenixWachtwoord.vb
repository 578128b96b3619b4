Imports System.Text

Namespace Aanmelding

    ''' <summary>
    ''' De vaste XOR-versleuteling van de wachtwoorden zoals ze in de gebruikerstabel
    ''' staan. De sleutel en de codering mogen hier niet wijzigen.
    ''' </summary>
    Public Module TaltenixWachtwoord

        Public Const Sleutel As String = "TALTENIX"

        Private ReadOnly Ansi As Encoding = MaakAnsi()

        Private Function MaakAnsi() As Encoding
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Return Encoding.GetEncoding(1252)
        End Function

        ''' <summary>
        ''' Het versleutelde wachtwoord; een leeg wachtwoord geeft een lege tekst.
        ''' </summary>
        Public Function Versleuteld(wachtwoord As String) As String
            Dim w = If(wachtwoord, "").Trim()
            If w = "" Then Return ""
            Dim paswoord = Ansi.GetBytes(w)
            Dim sleutelBytes = Ansi.GetBytes(Sleutel)
            Dim uit(paswoord.Length - 1) As Byte
            For i As Integer = 1 To paswoord.Length
                uit(i - 1) = paswoord(i - 1) Xor sleutelBytes(i Mod sleutelBytes.Length)
            Next
            Return Ansi.GetString(uit).Trim(" "c)
        End Function

    End Module

End Namespace
