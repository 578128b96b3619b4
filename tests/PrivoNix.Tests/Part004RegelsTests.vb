Imports System.IO
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Data.Kbo

''' <summary>Rules in 004 that jobs rest on and that need no database.</summary>
Public Class Part004RegelsTests

    <Fact>
    Public Sub VolgendDocumentnummerHoudtVormEnBreedte()
        ' An empty number starts from the date: the two-digit year 24 followed by 0001.
        Assert.Equal("240001", DocumentNummer.Volgende("", New Date(2024, 5, 1)))
        ' Surrounding spaces are dropped, and the digit run keeps its width with leading zeros.
        Assert.Equal("0100", DocumentNummer.Volgende(" 0099 "))
        ' When the digits run out, the number grows wider: 999 becomes 1000.
        Assert.Equal("1000", DocumentNummer.Volgende("999"))
        ' Only the digit run is incremented, and the letters before or after it are kept.
        Assert.Equal("008A", DocumentNummer.Volgende("007A"))
        Assert.Equal("INV100", DocumentNummer.Volgende("INV099"))
        ' A number with no digits gets a 1 appended.
        Assert.Equal("ABC1", DocumentNummer.Volgende("ABC"))
    End Sub

    <Fact>
    Public Sub KboBestandLeestAanhalingstekensEnRegelsBinnenEenVeld()
        ' A doubled quote inside a quoted field reads as one quote. A quoted field may span a line
        ' feed, which comes back as a space, and a trailing comma adds an empty last field.
        Dim csv As New KboCsv(New StringReader("""0123.456.789"",""Bakkerij """"De Korst"""""",2" & vbLf & """0200.000.001"",""Lange" & vbLf & "naam""," & vbLf))
        Assert.True(csv.Lees())
        Assert.Equal({"0123.456.789", "Bakkerij ""De Korst""", "2"}, csv.Velden)
        Assert.True(csv.Lees())
        Assert.Equal({"0200.000.001", "Lange naam", ""}, csv.Velden)
        Assert.False(csv.Lees())

        ' Nummer drops the dots and returns Nothing for a dash-separated form.
        Assert.Equal(123456789L, KboCsv.Nummer("0123.456.789").Value)
        Assert.Null(KboCsv.Nummer("0123-456"))
        ' Datum accepts only the dd-MM-yyyy form and rejects 29 February in a year that is not a
        ' leap year.
        Assert.Equal(New Date(2024, 2, 29), KboCsv.Datum("29-02-2024").Value)
        Assert.Null(KboCsv.Datum("29-02-2023"))
        Assert.Null(KboCsv.Datum("2024-02-29"))
    End Sub

End Class
