' Stores and reads Slack channel choices as key/value rows in the TALTENIX.settings table: one
' channel per relation, and one channel per team notification event. Each channel is saved as a
' single "id|name" text and split back into its two parts on reading. All writes go through
' ZetAsync: an empty value deletes the row, and any other value updates or inserts it. Each public
' method opens its own connection and disposes of it when it is done.
Imports System.Threading
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Relaties


  ''' <summary>
  ''' SQL-implementatie van <see cref="ISlackInstellingen"/>.
  ''' 
  ''' Twee settings-reeksen:
  ''' <list type="bullet">
  ''' <item><description><c>PrivoNix\Slack\Relatie\{relatieId}</c> -- de relatie-koppeling, waarde <c>kanaalId|kanaalNaam</c>.</description></item>
  ''' <item><description><c>PrivoNix\Slack\Melding\{eventnaam}</c> -- de team-melding-bestemming, waarde <c>kanaalId|kanaalNaam</c>.</description></item>
  ''' </list>
  ''' Een lege waarde verwijdert de instelling.
  ''' </summary>
  Public Class SqlSlackInstellingen
    Implements ISlackInstellingen

    ''' <summary>
    ''' Key prefixes. The relation id or event tag is appended directly, so
    ''' "PrivoNix\Slack\Relatie\" plus relation 42 gives the key "PrivoNix\Slack\Relatie\42".
    ''' </summary>
    Private Const Relatie As String = "PrivoNix\Slack\Relatie\"
    Private Const Melding As String = "PrivoNix\Slack\Melding\"

    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
      _db = db
    End Sub


    ''' <summary>
    ''' De kanaaltekst-splitsing (id|naam) in zijn twee delen; een waarde
    ''' zonder scheidingsteken geldt als zowel id als naam.
    ''' </summary>
    Private Shared Function Splits(waarde As String) As (Id As String, Naam As String)

      ' Splitting on at most two parts keeps any later "|" in the name, so "C1|a|b" gives ("C1",
      ' "a|b"). A null value becomes ("", "").
      Dim delen = If(waarde, "").Split("|"c, 2)

      Return (delen(0), If(delen.Length > 1, delen(1), delen(0)))

    End Function


#Region "Relatie-Slack"

    Public Async Function KanaalVanRelatieAsync(relatieId As Integer) As Task(Of (kanaalId As String, kanaalNaam As String)) Implements ISlackInstellingen.KanaalVanRelatieAsync

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        ' If no row matches, the scalar is null, so the caller gets ("", "") instead of an
        ' exception.
        Dim waarde = Await conn.ExecuteScalarAsync(Of String)(
          "SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k",
          New With {.k = Relatie & relatieId})

        Return Splits(waarde)
      End Using

    End Function


    Public Async Function KoppelAsync(relatieId As Integer, kanaalId As String, kanaalNaam As String) As Task Implements ISlackInstellingen.KoppelAsync

      Using conn = Await _db.OpenAsync(CancellationToken.None)

        ' A blank channel id turns into an empty value, which makes ZetAsync delete the relation's
        ' link.
        Await ZetAsync(conn, Relatie & relatieId,
          If(String.IsNullOrWhiteSpace(kanaalId), "", kanaalId & "|" & kanaalNaam))
      End Using

    End Function

#End Region

#Region "Team-meldingen"

    Public Async Function MeldingenAsync() As Task(Of Dictionary(Of String, (kanaalId As String, kanaalNaam As String))) Implements ISlackInstellingen.MeldingenAsync

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        Dim rijen = Await conn.QueryAsync(Of (sleutel As String, waarde As String))(
          "SELECT setting_key, setting_value FROM TALTENIX.settings WHERE setting_key LIKE @s",
          New With {.s = Melding & "%"})

        ' Rows with blank values are skipped. Stripping the prefix turns
        ' "PrivoNix\Slack\Melding\x" into the key "x". Keys are compared case-insensitively.
        Return rijen.Where(Function(r) Not String.IsNullOrWhiteSpace(r.waarde)).ToDictionary(
          Function(r) r.sleutel.Substring(Melding.Length),
          Function(r) Splits(r.waarde),
          StringComparer.OrdinalIgnoreCase)

      End Using

    End Function


    Public Async Function BewaarMeldingenAsync(meldingen As Dictionary(Of String, (kanaalId As String, kanaalNaam As String))) As Task Implements ISlackInstellingen.BewaarMeldingenAsync

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        ' Only events in SlackGebeurtenis.Alle are written. Dictionary entries with other tags are
        ' ignored, and an event that is missing or has a blank id has its row deleted.
        For Each g In SlackGebeurtenis.Alle

          Dim m As (Id As String, Naam As String)
          m = Nothing
          Dim waarde = If(meldingen.TryGetValue(g.Tag, m) AndAlso Not String.IsNullOrWhiteSpace(m.Id),
            m.Id & "|" & m.Naam, "")

          Await ZetAsync(conn, Melding & g.Tag, waarde)
        Next

      End Using

    End Function

#End Region

    Private Async Function ZetAsync(conn As SqlConnection, sleutel As String, waarde As String) As Task

      If waarde = "" Then
        Await conn.ExecuteAsync(
          "DELETE FROM TALTENIX.settings WHERE setting_key = @sleutel",
          New With {sleutel})

      Else
        ' UPDLOCK with HOLDLOCK keeps the key locked from the EXISTS check until the write, so two
        ' concurrent calls cannot both take the INSERT branch. _db.Gebruiker is recorded as the
        ' creator and modifier.
        Await conn.ExecuteAsync(
          "
IF EXISTS (SELECT 1 FROM TALTENIX.settings WITH (UPDLOCK, HOLDLOCK) WHERE setting_key = @sleutel)
    UPDATE TALTENIX.settings SET setting_value = @waarde, ts_modif = GETDATE(), user_modif = @wie WHERE setting_key = @sleutel
ELSE
    INSERT INTO TALTENIX.settings (setting_key, setting_value, ts_crea, user_crea, ts_modif, user_modif) VALUES (@sleutel, @waarde, GETDATE(), @wie, GETDATE(), @wie)",
          New With {sleutel, waarde, .wie = _db.Gebruiker})
      End If

    End Function

  End Class

End Namespace
