Imports Microsoft.VisualBasic.FileIO
Imports PrivoNix.Aankoop
Imports PrivoNix.Boekhouden
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports Scriban

Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken, IHuisstijlen
    ''' <summary>
    ''' Haal de lijst van beschikbare bedrijven om hun gegevens af te drukken
    ''' </summary>
    ''' <returns>Lijst van naam/nummer</returns>
    Public Async Function BedrijvenAsync() As Task(Of List(Of LayoutBedrijfKeuze)) Implements IHuisstijlen.BedrijvenAsync
        Dim keuzes As New List(Of LayoutBedrijfKeuze)
        Using db = Await _db.OpenAsync(Nothing)
            Dim ids = Await db.QueryAsync(Of Integer)("SELECT id FROM TALTENIX.invoice_companies ORDER BY 1")
            For Each id In ids
                ' One open connection serves every company in the loop, instead of one connection
                ' per id.
                keuzes.Add(Keuze(id, Await BedrijfGegevensAsync(db, id, True)))
            Next
        End Using
        Return keuzes

    End Function
    ''' <summary>
    ''' Haal de gegevens van één bedrijf om af te drukken
    ''' </summary>
    ''' <returns>Naam/nummer van het bedrijf, of Nothing als het niet bestaat</returns>
    Public Async Function BedrijfAsync(bedrijfId As Integer) As Task(Of LayoutBedrijfKeuze) Implements IHuisstijlen.BedrijfAsync
        Using db = Await _db.OpenAsync(Nothing)
            Dim bedrijf = Await BedrijfGegevensAsync(db, bedrijfId, False)
            Return If(bedrijf Is Nothing, Nothing, Keuze(bedrijfId, bedrijf))
        End Using

    End Function
    ''' <summary>
    ''' Sla de BIC bij een IBAN op in de instellingen, of wis ze als er geen BIC is
    ''' </summary>
    ''' <param name="iban">De beschikbare IBAN-code</param>
    ''' <param name="bic">De te bewaren BIC</param>
    Public Async Function BewaarBicAsync(iban As String, bic As String) As Task Implements IHuisstijlen.BewaarBicAsync
        Dim sleutel = BicSleutel(iban)
        ' Without a key no setting can be tied to this IBAN, so nothing is stored or cleared.
        If sleutel = "" Then Exit Function

        Dim normBic = Betaalbestand.NormaalIban(bic)
        ' A missing user is stored as an empty name, and longer names are cut to their first 15
        ' characters before going into user_crea and user_modif.
        Dim gebruiker = If(_db.Gebruiker, "")
        If gebruiker.Length > 15 Then gebruiker = gebruiker.Substring(0, 15)

        Using db = Await _db.OpenAsync(Nothing)
            ' An empty normalised value deletes the setting instead of storing an empty one.
            If normBic = "" Then
                Await db.ExecuteAsync(
                    "DELETE FROM TALTENIX.settings WHERE setting_key = @sleutel",
                    New With {.sleutel = sleutel})
            Else
                ' The update touches only the value and the modification columns, so ts_crea and
                ' user_crea keep their values from the first insert. Either way there is one row
                ' per key.
                Await db.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @wie, GETDATE(), @wie)",
                    New With {.sleutel = sleutel, .waarde = normBic, .wie = gebruiker})
            End If
        End Using
    End Function
    ''' <summary>
    ''' Maak QR-code vanuit een factuurnummer
    ''' </summary>
    Public Async Function BetaalcodeAsync(nummer As String) As Task(Of String) Implements IHuisstijlen.BetaalcodeAsync
        Using db = Await _db.OpenAsync(Nothing)
            Dim rij = Await CrystalAfdrukken.FactuurRijAsync(db, nummer, 1)
            ' An unknown invoice, or one with nothing left to pay (zero or negative), gets no
            ' payment code.
            If rij Is Nothing OrElse rij.te_betalen <= 0 Then Return ""
            Dim bedrijf = Await BedrijfGegevensAsync(db, rij.bedrijf, True)
            If bedrijf.bank1.Trim = "" Then Return ""
            Return Await CrystalAfdrukken.QrAsync(db, rij, True, bedrijf.name, bedrijf.bank1)
        End Using
    End Function

    ''' <summary>
    ''' Haal de gegevens van een zekere printbron als voorbeeld
    ''' </summary>
    ''' <param name="nummer">Nummer van het document om weer te geven als voorbeeld</param>
    ''' <param name="metPdf">Geef de PDF-versie van de afdruk</param>
    Public Async Function VoorbeeldAsync(soort As DocumentSoort,
        nummer As String,
        stijl As Huisstijl,
        Optional metPdf As Boolean = False) As Task(Of LayoutVoorbeeld) Implements IHuisstijlen.VoorbeeldAsync
        ' Passing metPdf and Not metPdf asks for exactly one output form.
        Dim resultaat = Await MaakAsync(soort, nummer, stijl, metPdf, Not metPdf, Nothing, False, False)
        ' PdfPad holds the path of whichever form was made. It lands in Pdf or Png according to
        ' metPdf, and the other field stays empty.
        Return New LayoutVoorbeeld With {
            .Png = If(metPdf, "", resultaat.PdfPad),
            .Pdf = If(metPdf, resultaat.PdfPad, ""),
            .Fout = resultaat.Fout
        }
    End Function

End Class
