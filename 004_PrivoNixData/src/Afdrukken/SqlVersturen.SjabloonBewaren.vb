Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Afdrukken
  Partial Public Class SqlVersturen
    Implements IVersturen

    ''' <summary>Ophalen mailsjabloon per documentsoort</summary>
    Private Shared Async Function SjabloonInTaalAsync(conn As SqlConnection, soort As DocumentSoort, taal As Integer, Optional bedrijf As Integer = 0) As Task(Of (MailSjabloon, String))
      Dim gezocht = Await SjabloonAsync(conn, soort, taal, bedrijf)

      'Valt er niets te vertalen?
      If Documenttaal.OfNederlands(taal) = 1 _
      OrElse Not String.IsNullOrWhiteSpace(gezocht.Html) Then
        Return (gezocht, "")
      End If

      'Anders de Nederlandse tekst ophalen, met een aanwijzing voor de vertaling.
      Dim nl = Await SjabloonAsync(conn, soort, 1, bedrijf)

      'Mogelijk geen Nederlandse mailtekst; het fiche toont het dan leeg.
      If String.IsNullOrWhiteSpace(nl.Html) Then Return (gezocht, "")

      'Aanwijzing samenstellen.
      Dim tnaam = Documenttaal.Naam(taal)
      Dim aanwijzing = $"Er is nog geen mailtekst in het {tnaam} voor {TaltenixTitel(soort, 1).ToLowerInvariant}: hieronder staat de Nederlandse. " _
                     & $"Vertaal ze hier voor je verstuurt, of stel ze één keer in bij Beheer › Mailteksten ({tnaam})."

      ' This returns the Dutch template, not the requested language, together with the hint.
      Return (nl, aanwijzing)
    End Function

    Public Shared Async Function BetalingstermijnInTaalAsync(conn As SqlConnection, sys As String, tekst As String, taal As Integer) As Task(Of String)
      'Vertaling van een betalingstermijn (code 23) naar de gevraagde taal;
      'zonder vertaling blijft de tekst ongewijzigd.
      Dim waarde = (If(tekst, "")).Trim
      ' Blank input is returned as is, with Nothing becoming "".
      If waarde = "" Then Return If(tekst, "")
      Dim col = Documenttaal.Kolom(taal)
      ' If several codes match, a match on descr_l1 wins, then the lowest value.
      Dim vertaald = Await conn.ExecuteScalarAsync(Of String)(
        $"
SELECT TOP (1) LTRIM(RTRIM(ISNULL({col}, N''))) FROM {sys}code
WHERE code = 23 AND (descr_l1 = @t OR descr_l2 = @t OR descr_l3 = @t OR descr_l4 = @t)
ORDER BY CASE WHEN descr_l1 = @t THEN 0 ELSE 1 END, value",
        New With {.t = waarde})
      ' A missing or blank translation returns the original text untrimmed.
      Return If(String.IsNullOrWhiteSpace(vertaald), tekst, vertaald)
    End Function

    Public Async Function BewaarSjabloonAsync(s As MailSjabloon) As Task Implements IVersturen.BewaarSjabloonAsync
      'Onderwerp en mailtekst via Teksten (TXT_ID in TALTENIX.settings), Cc/Bcc rechtstreeks
      'als setting; alles in één transactie.
      Dim geb = _db.Gebruiker
      Using conn = Await _db.OpenAsync, tx = conn.BeginTransaction()
        Dim Zet = Async Function(sleutel As String, waarde As String) As Task
                    Await BewaarSleutelAsync(conn, tx, sleutel, waarde, geb)
                  End Function
        ' A negative company is saved under company 0.
        Dim bedr = System.Math.Max(0, s.Bedrijf)
        For Each paar In {("Onderwerp", s.Onderwerp), ("Tekst", s.Html)}
          Dim sleutel = EigenSleutel(s.Soort, paar.Item1, s.Taal, bedr)
          Dim tid As Integer
          ' A missing or non-numeric setting leaves tid at 0. The id returned by
          ' Teksten.BewaarAsync is then stored back under the key.
          Integer.TryParse(Await conn.ExecuteScalarAsync(Of String)("SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @sleutel", New With {.sleutel = sleutel}, tx), tid)
          Dim nieuw = Await Teksten.BewaarAsync(conn, tx, tid, If(paar.Item2, ""), geb)
          Await Zet(sleutel, nieuw.ToString)
        Next
        Await Zet(EigenSleutel(s.Soort, "Cc", s.Taal, bedr), Kort(If(s.Cc, "").Trim, 255))
        Await Zet(EigenSleutel(s.Soort, "Bcc", s.Taal, bedr), Kort(If(s.Bcc, "").Trim, 255))
        ' Nothing is kept until this commit. An exception before it disposes the open transaction,
        ' which rolls back every key written so far.
        tx.Commit()
      End Using
    End Function

    ''' <summary>Schrijft een instelling binnen de transactie; een lege waarde verwijdert de sleutel.</summary>
    Private Shared Async Function BewaarSleutelAsync(conn As SqlConnection, tx As SqlTransaction, sleutel As String, waarde As String, gebruiker As String) As Task
      If waarde = "" Then
        Await conn.ExecuteAsync("DELETE FROM TALTENIX.settings WHERE setting_key = @sleutel", New With {sleutel}, tx)
      Else
        Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.settings WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @gebruiker WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                                New With {sleutel, waarde, gebruiker}, tx)
      End If
    End Function

    Public Async Function SjabloonTerugAsync(soort As DocumentSoort, taal As Integer, Optional bedrijf As Integer = 0) As Task Implements IVersturen.SjabloonTerugAsync
      'Verwijderen: de eigen-taal set van dit bedrijf.
      Using conn = Await _db.OpenAsync, tx = conn.BeginTransaction()
        'Tekst(en)-TXT_ID ophalen om deze samen te verwijderen met de settings
        Dim sleutels = {"Onderwerp", "Tekst", "Cc", "Bcc"}.Select(Function(k) EigenSleutel(soort, k, taal, bedrijf)).ToList
        ' Only Onderwerp and Tekst hold TXT_IDs, while Cc and Bcc hold addresses, so only the
        ' first two keys are read. Values that are not a positive integer are dropped.
        Dim txtIds = (Await conn.QueryAsync(Of String)("SELECT setting_value FROM TALTENIX.settings WHERE setting_key IN @t", New With {.t = sleutels.Take(2).ToList}, tx)) _
          .Select(Function(v) If(Integer.TryParse(v, Nothing), CInt(v), 0)) _
          .Where(Function(i) i > 0) _
          .ToList

        'Verwijder eerst de tekst (als die er is), dan pas de settings.
        If txtIds.Count > 0 Then
          ' The ids were read first because once the settings are deleted, nothing points to these
          ' text rows any more.
          Await conn.ExecuteAsync("DELETE FROM TALTENIX.txt WHERE txt_id IN @txtIds", New With {.txtIds = txtIds}, tx)
        End If
        'Verwijder de eigen-taalsleutels van dit bedrijf.
        Await conn.ExecuteAsync("DELETE FROM TALTENIX.settings WHERE setting_key IN @sleutels", New With {.sleutels = sleutels}, tx)

        tx.Commit()
      End Using
    End Function

  End Class
End Namespace
