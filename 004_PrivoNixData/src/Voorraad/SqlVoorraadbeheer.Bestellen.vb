' Turns order-proposal rows into saved purchase orders and parses typed quantities from the
' current culture. BestellenAsync picks a supplier for each row, groups the rows by supplier, and
' builds one order per group. Each order starts with a header line, followed by article lines
' priced from the stock and supplier tables. After each order is saved, its articles are marked as
' ordered in stock. GetyptAantal supplies the typed quantity, which is used both to filter the
' rows and to decide how much to order.
Imports PrivoNix.Aankoop
Imports PrivoNix.Data.Aankoop
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad
  Partial Public Class SqlVoorraadbeheer
    Implements IBeginvoorraad, IBibliotheekMatch, IVoorraadActies, IVoorraadbeheer

#Region "Acties"

    ''' <summary>
    ''' Maak van een bestelvoorstel één bestelbon per leverancier. Rijen zonder
    ''' leverancier of zonder voorstel en zonder getypt aantal worden overgeslagen. Een artikel wordt binnen
    ''' één bestelbon maar één keer besteld; de bestelde artikels worden daarna in de
    ''' voorraad als besteld gemarkeerd.
    ''' </summary>
    Public Async Function BestellenAsync(rijen As IEnumerable(Of BestelvoorstelRij), Optional leverancierId As Integer = 0) _
    As Task(Of (bestellingen As List(Of String), fout As String)) Implements IVoorraadbeheer.BestellenAsync
      ' Holds the numbers of the saved orders. It is returned on every exit, so a caller still
      ' sees the orders created before a failure.
      Dim aangemaakt As New List(Of String)

      ' Alles selecteren waarvoor een bestelling aangemaakt moet worden.
      Dim partijen As List(Of (rij As BestelvoorstelRij, lev As Integer)) = If(rijen, Enumerable.Empty(Of BestelvoorstelRij)()).
        Select(Function(r) (rij:=r, lev:=(New SupplierPicker(Nothing) With {.PreferredSupplierId = leverancierId}).PickSupplier(r).Item2)).
        Where(Function(p) p.lev <> 0 AndAlso (p.rij.Voorstel > 0 OrElse GetyptAantal(p.rij) > 0)).
        ToList

      If partijen.Count = 0 Then Return (aangemaakt, "Er is niets om te bestellen (of de artikels hebben geen leverancier).")
      Dim repo As New SqlBestelbonnen(_db) With {.GebruikerNaam = GebruikerNaam}

      For Each leverancierGroep In partijen.GroupBy(Function(p) p.lev)
        ' Nothing stops the whole run. Orders already saved for earlier groups stay in the
        ' database.
        Dim bon As Bestelbon = Await repo.NieuwAsync(leverancierGroep.Key)
        If bon Is Nothing Then
          Return (aangemaakt, String.Format("Leverancier {0} bestaat niet (meer).", leverancierGroep.Key))
        End If

        Dim taal As Integer
        Using db As SqlConnection = Await _db.OpenAsync
          ' A language of NULL or 0 counts as 1. Only language 2 changes the header text below,
          ' while the description column follows the clamped language number.
          taal = Await db.ExecuteScalarAsync(Of Integer)(
          "SELECT ISNULL(NULLIF(language, 0), 1) FROM TALTENIX.relation WHERE id = @id",
          New With {.id = leverancierGroep.Key})
        End Using
        ' This article-less header line comes before all article lines on the order.
        bon.Lijnen.Add(New BestelLijn() With {.Omschrijving = If(taal = 2, "Stock", "Voorraad"), .Doel = 3})

        Dim besteldeArtikels As New HashSet(Of String) ' Beveilig tegen dubbele bestelling binnen 1 nieuwe bestelopdracht.

        ' Op alle lijnen de locatie, de plaats en eventueel het aantal overnemen
        For Each partij In leverancierGroep
          Dim rij As BestelvoorstelRij = partij.rij
          If Not besteldeArtikels.Add($"{rij.ArtType}:{rij.ArtId}") Then Continue For

          Dim art As (catalogus As Double, korting As Double, aankoop As Double,
          leverancierCode As String, leverancierOmschrijving As String, klantCode As String,
          omschrijving As String, eenheid As String) = Nothing
          Using db As SqlConnection = Await _db.OpenAsync
            ' Dapper's QueryFirstAsync throws when no stock row matches. Supplier prices are
            ' joined only for type 1 and otherwise fall back to the stock prices, then to 0.
            art = Await db.QueryFirstAsync(Of (Double, Double, Double, String, String, String, String, String))(
            $"
SELECT COALESCE(ms.catalog_price, s.catalog_price, 0), COALESCE(ms.discount, s.discount, 0), COALESCE(ms.cost_price, s.costprice, 0),
       ISNULL(ms.supp_ref, N''), ISNULL(ms.supp_descr, N''), ISNULL(s.call_id, N''),
       ISNULL(NULLIF(s.descr_l{Math.Max(1, Math.Min(4, taal))}, N''), ISNULL(s.descr_l1, N'')), ISNULL(s.unit, N'')
FROM TALTENIX.stock AS s
LEFT JOIN TALTENIX.mat_supplier AS ms ON s.art_type = 1 AND ms.mat_id = s.art_id AND ms.supplier_id = @lev
WHERE s.art_id = @ArtId AND s.art_type = @ArtType",
              New With {.lev = leverancierGroep.Key, .ArtId = rij.ArtId, .ArtType = rij.ArtType})
          End Using

          Dim aantalteBestellen As Double = GetyptAantal(rij)
          ' A typed quantity overrides the proposal. The filter above guarantees that at least one
          ' of them is positive.
          If aantalteBestellen <= 0 Then
            aantalteBestellen = rij.Voorstel
          End If

          bon.Lijnen.Add(New BestelLijn With {.ArtId = rij.ArtId, .ArtType = rij.ArtType,
          .Code = art.klantCode, .Omschrijving = art.omschrijving, .Eenheid = art.eenheid,
          .Besteld = aantalteBestellen, .Catalogusprijs = art.catalogus, .Korting = art.korting, .Aankoopprijs = art.aankoop,
          .RefLeverancier = art.leverancierCode, .Opmerking = art.leverancierOmschrijving,
          .Locatie = rij.LocatieId, .Positie = rij.Plaats, .Doel = 3,
          .Leverdatum = bon.Leverdatum})
        Next

        Dim resultaat As (nummer As String, fout As String) = Await repo.BewaarAsync(bon)
        ' Any non-empty error ends the run. The message lists the order numbers saved so far.
        If resultaat.fout <> "" Then
          Return (aangemaakt, $"Bestelbon voor {bon.Leverancier}: {resultaat.fout}" &
          If(aangemaakt.Count > 0, $" (al gemaakt: {String.Join(", ", aangemaakt)})", ""))
        End If
        aangemaakt.Add(resultaat.nummer)

        ' This runs only after a successful save, so stock is marked only with the number of an
        ' order that exists.
        Using db As SqlConnection = Await _db.OpenAsync
          For Each sleutel In besteldeArtikels
            Dim typeEnId() As String = sleutel.Split(":"c)
            Await db.ExecuteAsync("UPDATE TALTENIX.stock SET ordered = 1, ordered_doc = @nummer, ts_modif = GETDATE(), user_modif = @wie WHERE art_type = @t AND art_id = @a",
            New With {.nummer = resultaat.nummer, .wie = _db.Gebruiker, .t = CInt(typeEnId(0)), .a = CInt(typeEnId(1))})
          Next
        End Using
      Next

      Return (aangemaakt, "")
    End Function

    ''' <summary>Het getypte aantal van een rij (huidige cultuur), 0 als het leeg of onleesbaar is.</summary>
    Private Shared Function GetyptAantal(rij As BestelvoorstelRij) As Double
      Dim aantal As Double
      ' A null text becomes "", and an empty or unreadable text returns 0.
      Dim s = If(rij.AantalTekst, "").Trim
      Dim nf = Globalization.CultureInfo.CurrentCulture.NumberFormat
      ' A group separator not followed by three digits is a decimal mark: "2.5" under a culture that
      ' groups with "." is 2.5, not 25.
      If s.Split({nf.NumberDecimalSeparator}, StringSplitOptions.None)(0).Split({nf.NumberGroupSeparator}, StringSplitOptions.None).Skip(1).Any(Function(g) g.Length <> 3) Then _
        s = s.Replace(nf.NumberGroupSeparator, nf.NumberDecimalSeparator)
      Return If(Double.TryParse(s, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, aantal), aantal, 0)
    End Function
#End Region
  End Class
End Namespace
