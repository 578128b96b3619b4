' Holds the chat data model: users, fixed user groups, conversations, emoji reactions and
' messages. Most members are plain values filled in elsewhere. Three read-only properties compute
' results: a user's online state from the last-activity time, and a message's image check and
' one-line preview. A message also carries copies of its conversation's name and type and of the
' replied-to text, so it can be shown without loading those separately.
Namespace Chat

  ''' <summary>Een ERP-gebruiker die de chatfunctionaliteit kan gebruiken.</summary>
  Public Class ChatGebruiker

    Property Id As Integer

    Property Login As String = ""

    Property Naam As String = ""

    Property Email As String = ""

    Property LaatstActief As Date?

    ReadOnly Property Online As Boolean
      Get
        If LaatstActief.HasValue Then
          ' Counts as online only under two minutes since last activity, by local clock: 90
          ' seconds ago gives 1.5 < 2, true; exactly 2 minutes is false.
          Return (Date.Now - LaatstActief.Value).TotalMinutes < 2
        End If
        Return False
      End Get
    End Property

  End Class

  ''' <summary>Een statische groep gebruikers die collectief in conversaties voorkomt.</summary>
  Public Class ChatTaltenixGroep

    Property Id As Integer

    Property Naam As String = ""

    Property LidIds As New List(Of Integer)

  End Class

  ''' <summary>Een conversatie (directe chat, rechtstreekse of groepsconversatie).</summary>
  Public Class ChatGesprek

    Property Id As Integer

    Property Soort As Gesprekssoort

    Property Naam As String = ""

    Property DoorId As Integer

    Property Aangemaakt As Date

    Property Leden As New List(Of ChatGebruiker)

    Property BeheerderIds As New List(Of Integer)

    Property LaatsteTekst As String = ""

    Property LaatsteVan As String = ""

    Property LaatsteOp As Date?

    Property Ongelezen As Integer

    Property AnderId As Integer

    Property Stil As Boolean

  End Class

  ''' <summary>Een reactie op een chatbericht (emoji geaggregeerd).</summary>
  Public Class ChatReactie

    Property Emoji As String = ""

    Property Namen As New List(Of String)

    Property DoorMij As Boolean

  End Class

  ''' <summary>Een bericht in een conversatie.</summary>
  Public Class ChatBericht

    Property Id As Integer

    Property GesprekId As Integer

    Property VanId As Integer

    Property VanNaam As String = ""

    Property Tekst As String = ""

    Property Verstuurd As Date

    Property Gewijzigd As Date?

    Property Verwijderd As Date?

    Property BijlageId As Integer?

    Property BijlageNaam As String = ""

    Property BijlageSoort As String = ""

    Property BijlageGrootte As Integer

    Property GelezenAantal As Integer

    Property Ontvangers As Integer

    Property Reacties As New List(Of ChatReactie)

    Property AntwoordOp As Integer?

    Property AntwoordTekst As String = ""

    Property AntwoordVan As String = ""

    Property GesprekNaam As String = ""

    Property GesprekSoort As Gesprekssoort

    ReadOnly Property IsAfbeelding As Boolean
      Get
        ' Needs both an attachment id and a MIME type beginning with "image/", in any letter case.
        Return BijlageId.HasValue AndAlso BijlageSoort.StartsWith("image/", StringComparison.OrdinalIgnoreCase)
      End Get
    End Property

    ReadOnly Property Voorbeeld As String
      Get
        ' A deleted message shows this fixed text whatever its text or attachment holds.
        If Verwijderd.HasValue Then Return "Bericht verwijderd"
        ' Line breaks become spaces so the preview fits one line; "a\r\nb" gives "a  b", with the
        ' two spaces kept.
        Dim t = Tekst.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If t = "" Then
          If BijlageId.HasValue Then
            ' The GIF test comes first because "image/gif" would also pass IsAfbeelding. Empty
            ' text with no attachment stays "".
            t = If(BijlageSoort.Equals("image/gif", StringComparison.OrdinalIgnoreCase), "GIF", If(IsAfbeelding, "Afbeelding", "Bestand: " & BijlageNaam))
          End If
        End If
        ' Longer than 140 characters is cut to 137 plus an ellipsis, so 200 characters become 138;
        ' exactly 140 is kept whole.
        Return If(t.Length > 140, t.Substring(0, 137) & "…", t)
      End Get
    End Property

  End Class

End Namespace
