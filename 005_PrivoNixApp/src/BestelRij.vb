' Wraps one existing order line as an editable, bindable row for receiving goods: text properties
' format and parse the line's numbers and write edits straight through to the wrapped line. Every
' write path checks KanWijzigen and raises PropertyChanged for each dependent display property,
' then calls the optional change callback through Meld. Apart from the line, the only state is the
' amount received now, which starts at the open quantity, is reset when the ordered quantity
' changes, and is clamped to the open quantity on input.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports PrivoNix.Aankoop
Imports PrivoNix.Data

''' <summary>
''' Een rij rond een bestaande <see cref="BestelLijn"/>. De gebruiker kan hier
''' opgeven hoeveel er <b>nu</b> effectief ontvangen wordt
''' (<see cref="NuAantal"/>). De rest blijft als backorder op de bestelling staan.
''' </summary>
Public Class BestelRij
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The wrapped line; every setter writes directly into it, so changes show up in the caller's
    ''' line object.
    ''' </summary>
    Private _Lijn As BestelLijn
    ''' <summary>
    ''' Amount received now; NuOntvangen and NuAantal expose it only while KanOntvangen holds.
    ''' </summary>
    Private _nu As Double
    ''' <summary>
    ''' Optional callback that Meld invokes once after raising the events.
    ''' </summary>
    Private ReadOnly _gewijzigd As Action

    Public ReadOnly Property Lijn As BestelLijn
        Get
            Return _Lijn
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(l As BestelLijn, Optional gewijzigd As Action = Nothing)
        _Lijn = l
        _gewijzigd = gewijzigd
        ' Starts at the open quantity, clamped at zero: ordered 10 and delivered 4 gives 6, and
        ' delivered 12 gives 0.
        _nu = Math.Max(0, l.Besteld - l.Geleverd)
    End Sub

    ''' <summary>
    ''' Raises one PropertyChanged per name, then calls the callback once, so a single edit that
    ''' affects several columns triggers the callback only once.
    ''' </summary>
    Private Sub Meld(ParamArray namen As String())
        For Each n In namen
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(n))
        Next
        _gewijzigd?.Invoke()
    End Sub

    ''' <summary>
    ''' Formats with the current culture and at most three decimals by default, so 1234.5 shows as
    ''' "1,234.5" under en-US and "1.234,5" under nl-BE.
    ''' </summary>
    Private Shared Function Getal(
        v As Double, Optional ByVal formaat As String = "#,##0.###") As String
        Return v.ToString(formaat, Globalization.CultureInfo.CurrentCulture)
    End Function

    Public ReadOnly Property KanWijzigen As Boolean
        Get
            Return _Lijn.KanWijzigen
        End Get
    End Property

    ' ── Vaste artikel­gegevens ────────────────────────────────────────────
    Public ReadOnly Property Code As String
        Get
            Return _Lijn.Code
        End Get
    End Property

    Public ReadOnly Property RefLeverancier As String
        Get
            Return _Lijn.RefLeverancier
        End Get
    End Property

    Public Property Omschrijving As String
        Get
            Return _Lijn.Omschrijving
        End Get
        Set(waarde As String)
            ' Read-only lines silently ignore the edit; no event is raised.
            If Not KanWijzigen Then Exit Property
            If If(waarde, "") <> _Lijn.Omschrijving Then
                _Lijn.Omschrijving = If(waarde, "").Trim
                Meld(NameOf(Omschrijving))
            End If
        End Set
    End Property

    ' ── Bestelde hoeveelheid ──────────────────────────────────────────────
    Public Property Aantal As String
        Get
            Return Getal(_Lijn.Besteld)
        End Get
        Set(waarde As String)
            Dim v As Double
            ' Only text that OfferteRij.LeesGetal accepts and that differs from the stored value
            ' is applied.
            If KanWijzigen AndAlso OfferteRij.LeesGetal(waarde, v) AndAlso v <> _Lijn.Besteld Then
                _Lijn.Besteld = v
                ' Changing the ordered quantity resets the amount received now to the new open
                ' quantity: ordered 12 and delivered 4 gives 8.
                _nu = Math.Max(0, v - _Lijn.Geleverd)
                Meld(NameOf(Aantal), NameOf(Totaal), NameOf(NuOntvangen), NameOf(Gewicht))
            End If
        End Set
    End Property

    Public Property AantalMetEenheid As String
        Get
            Return (Getal(_Lijn.Besteld) & " " & _Lijn.Eenheid).Trim
        End Get
        Set(waarde As String)
            If Not KanWijzigen Then Exit Property
            ' Splits the text into a number and an optional unit: "12,5 doos" gives "12,5" and
            ' "doos".
            Dim m = Text.RegularExpressions.Regex.Match(If(waarde, ""),
                                                        "^\s*([-+]?[0-9.,]+)\s*(.*)$")
            If m.Success Then
                ' Goes through the Aantal setter, so the KanWijzigen check, the parsing and the
                ' reset of the amount received now all apply here too.
                Aantal = m.Groups(1).Value
                Dim e = m.Groups(2).Value.Trim
                ' Without a unit in the text, the existing unit stays.
                If e <> "" Then Eenheid = e
                ' Raised whenever the pattern matches, even if neither the quantity nor the unit
                ' changed.
                Meld(NameOf(AantalMetEenheid))
            End If
        End Set
    End Property

    ' ── Prijzen verbergen ──────────────────────────────────────────────────
    Public Property PrijzenVerborgen As Boolean

    ''' <summary>
    ''' Extra hulpjes in de uitlegcel: catalogusprijs/korting, de code bij de
    ''' leverancier, waarheen de rij doorgeboekt is, en de opmerking als die
    ''' anders is dan de omschrijving. Bij verborgen prijzen valt de
    ''' prijs/korting­hint weg.
    ''' </summary>
    Public ReadOnly Property Uitleg As String
        Get
            ' Collects hint lines for the explanation cell and joins them with CRLF; with no hints
            ' it returns Nothing instead of an empty string.
            Dim hulp As New List(Of String)()
            If _Lijn.Catalogusprijs <> 0 AndAlso Not PrijzenVerborgen Then
                hulp.Add(VtF(
                    $"Catalogusprijs {Fmt.Prijs(_Lijn.Catalogusprijs)}") &
                    If(_Lijn.Korting <> 0,
                       $" − {Getal(_Lijn.Korting, "#,##0.##")} % = {Fmt.Prijs(_Lijn.Aankoopprijs)}", ""))
            End If
            If _Lijn.RefLeverancier <> "" Then
                hulp.Add(Vt("Code bij de leverancier: ") & _Lijn.RefLeverancier)
            End If
            If _Lijn.Doorgeboekt <> 0 Then
                hulp.Add(Vt("Doorgeboekt naar ") & NaarWaarTekst)
            End If
            ' The remark is added only when it is non-empty and differs from the description.
            If _Lijn.Opmerking <> "" AndAlso _Lijn.Opmerking <> _Lijn.Omschrijving Then hulp.Add(_Lijn.Opmerking)
            Return If(hulp.Count = 0, Nothing, String.Join(vbCrLf, hulp))
        End Get
    End Property

    Public Property Eenheid As String
        Get
            Return _Lijn.Eenheid
        End Get
        Set(waarde As String)
            If Not KanWijzigen Then Exit Property
            If If(waarde, "") <> _Lijn.Eenheid Then
                _Lijn.Eenheid = If(waarde, "").Trim
                Meld(NameOf(Eenheid))
            End If
        End Set
    End Property

    Public Property Catalogus As String
        Get
            ' A catalogue price of zero is shown as an empty cell.
            Return If(_Lijn.Catalogusprijs <> 0, Getal(_Lijn.Catalogusprijs, "#,##0.00##"), "")
        End Get
        Set(waarde As String)
            Dim v As Double
            If KanWijzigen AndAlso OfferteRij.LeesGetal(waarde, v) AndAlso v <> _Lijn.Catalogusprijs Then
                _Lijn.Catalogusprijs = v
                ' Purchase price = catalogue price less the discount, rounded to 4 decimals away
                ' from zero: 100 with 15 % gives 85.
                _Lijn.Aankoopprijs = Math.Round(v * (1 - _Lijn.Korting / 100), 4, MidpointRounding.AwayFromZero)
                Meld(NameOf(Catalogus), NameOf(Prijs), NameOf(Totaal))
            End If
        End Set
    End Property

    Public Property Korting As String
        Get
            Return If(_Lijn.Korting <> 0, Getal(_Lijn.Korting, "#,##0.##") & " %", "")
        End Get
        Set(waarde As String)
            Dim v As Double
            If KanWijzigen AndAlso
               OfferteRij.LeesGetal((If(waarde, "")).Replace("%", ""), v) AndAlso v <> _Lijn.Korting Then
                _Lijn.Korting = v
                ' The purchase price is only recalculated when a catalogue price exists; otherwise
                ' a manually entered price is kept.
                If _Lijn.Catalogusprijs <> 0 Then _Lijn.Aankoopprijs = Math.Round(_Lijn.Catalogusprijs * (1 - v / 100), 4, MidpointRounding.AwayFromZero)
                Meld(NameOf(Korting), NameOf(Prijs), NameOf(Totaal))
            End If
        End Set
    End Property

    Public Property Prijs As String
        Get
            Return Getal(_Lijn.Aankoopprijs, "#,##0.00##")
        End Get
        Set(waarde As String)
            Dim v As Double
            If KanWijzigen AndAlso OfferteRij.LeesGetal(waarde, v) AndAlso v <> _Lijn.Aankoopprijs Then
                ' A directly entered price overrides the one derived from catalogue price and
                ' discount; the discount itself stays unchanged.
                _Lijn.Aankoopprijs = v
                Meld(NameOf(Prijs), NameOf(Totaal))
            End If
        End Set
    End Property

    Public ReadOnly Property Totaal As Double
        Get
            ' Read from the line itself; the quantity and price setters raise its name so bound
            ' views re-read it.
            Return _Lijn.Totaal
        End Get
    End Property

    ''' <summary>Geschat gewicht van de hele rij (besteld × gewicht per eenheid), in kg.</summary>
    Public ReadOnly Property Gewicht As String
        Get
            ' Ordered quantity times weight per unit, e.g. 10 × 2.5 gives "25 kg"; without a unit
            ' weight the cell stays empty.
            Return If(_Lijn.GewichtPerEenheid <> 0,
                      (_Lijn.Besteld * _Lijn.GewichtPerEenheid).ToString("#,##0.##") & " kg", "")
        End Get
    End Property

    ' De rij gaat ofwel naar voorraad, ofwel naar een project.
    Public Property Voorraad As Boolean
        Get
            ' Doel code 3 means stock; setting stock to False writes 1.
            Return _Lijn.Doel = 3
        End Get
        Set(waarde As Boolean)
            If Not KanWijzigen OrElse waarde = Voorraad Then Exit Property
            _Lijn.Doel = If(waarde, 3, 1)
            ' Switching to stock clears the project code.
            If waarde Then _Lijn.ProjectId = ""
            Meld(NameOf(Voorraad), NameOf(Project))
        End Set
    End Property

    ''' <summary>Code van het project waar de rij toe behoort.</summary>
    Public Property Project As String
        Get
            Return _Lijn.ProjectId
        End Get
        Set(waarde As String)
            Dim nw = If(waarde, "").Trim
            If Not KanWijzigen OrElse nw = _Lijn.ProjectId Then Exit Property
            _Lijn.ProjectId = nw
            ' Only a non-empty project forces Doel to 1; clearing the project leaves Doel
            ' unchanged.
            If nw <> "" Then _Lijn.Doel = 1
            Meld(NameOf(Project), NameOf(Voorraad))
        End Set
    End Property

    ' ── Reeds ontvangen / waar staat de rij? ──────────────────────────────
    Public ReadOnly Property Geleverd As String
        Get
            Return If(_Lijn.Geleverd <> 0, Getal(_Lijn.Geleverd), "")
        End Get
    End Property

    Public ReadOnly Property Backorder As String
        Get
            Return If(_Lijn.Backorder <> 0, Getal(_Lijn.Backorder), "")
        End Get
    End Property

    Public ReadOnly Property NaarWaar As String
        Get
            Select Case _Lijn.Doorgeboekt
                ' A line with SeqNr 0 counts as new.
                Case 0 : Return If(_Lijn.SeqNr = 0, "nieuw", "")
                Case 2 : Return "leveringsbon " & _Lijn.DoorgeboektNaar
                Case 5 : Return "project " & _Lijn.DoorgeboektNaar
                Case 6 : Return "voorraad"
                Case 9 : Return "werkbon " & _Lijn.DoorgeboektNaar
                Case Else : Return $"doorgeboekt ({_Lijn.Doorgeboekt})"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Same cases as NaarWaar, but passed through Vt/VtF; NaarWaar keeps the plain Dutch words
    ''' because Ontvangen uses its first word as a key.
    ''' </summary>
    Public ReadOnly Property NaarWaarTekst As String
        Get
            Select Case _Lijn.Doorgeboekt
                Case 0 : Return If(_Lijn.SeqNr = 0, Vt("nieuw"), "")
                Case 2 : Return VtF($"leveringsbon {_Lijn.DoorgeboektNaar}")
                Case 5 : Return VtF($"project {_Lijn.DoorgeboektNaar}")
                Case 6 : Return Vt("voorraad")
                Case 9 : Return VtF($"werkbon {_Lijn.DoorgeboektNaar}")
                Case Else : Return VtF($"doorgeboekt ({_Lijn.Doorgeboekt})")
            End Select
        End Get
    End Property

    ' ── De ontvangst ───────────────────────────────────────────────────────
    ''' <summary>
    ''' Wat al ontvangen is: geleverd, backorder en waarheen de rij
    ''' doorgeboekt is.
    ''' </summary>
    Public ReadOnly Property Ontvangen As String
        Get
            ' Builds a label such as "4 · bo 6 → …": delivered 4 and backorder 6 on a delivery
            ' note give those parts followed by Vt("leveringsbon", "kort").
            Dim delen As New List(Of String)()
            If _Lijn.Geleverd <> 0 Then delen.Add(Geleverd)
            If _Lijn.Backorder <> 0 Then delen.Add("bo " & Backorder)
            Dim etiket = String.Join(" · ", delen)
            Dim bron = If(_Lijn.Doorgeboekt = 0, NaarWaar,
                          NaarWaar.Split(" "c)(0))
            If bron <> "" AndAlso bron <> "nieuw" Then
                etiket = If(etiket = "", Vt(bron, "kort"), etiket & " → " & Vt(bron, "kort"))
            End If
            ' "nieuw" is shown only when nothing has been delivered or is in backorder.
            Return If(etiket = "" AndAlso bron = "nieuw", Vt("nieuw"), etiket)
        End Get
    End Property

    ''' <summary>True als er nog iets open staat waarvan we nu kunnen binnenhalen.</summary>
    Public ReadOnly Property KanOntvangen As Boolean
        Get
            ' Only saved lines (SeqNr not 0) with an open quantity above a small tolerance
            ' qualify, so floating-point leftovers do not count as open.
            Return _Lijn.SeqNr <> 0 AndAlso _Lijn.Besteld - _Lijn.Geleverd > 0.000001
        End Get
    End Property

    ''' <summary>Hoeveel er <em>nu</em> ontvangen wordt (rest blijft backorder).</summary>
    Public Property NuOntvangen As String
        Get
            Return If(Not KanOntvangen, "", Getal(_nu))
        End Get
        Set(waarde As String)
            Dim v As Double
            If Not (KanOntvangen AndAlso OfferteRij.LeesGetal(waarde, v)) Then Exit Property
            ' Clamps to the range from 0 to the open quantity: ordered 10, delivered 4 and input 8
            ' gives 6, while -2 gives 0.
            _nu = Math.Max(0, Math.Min(v, _Lijn.Besteld - _Lijn.Geleverd))
            ' Raised directly instead of through Meld, so the change callback does not fire for
            ' this field.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(NuOntvangen)))
        End Set
    End Property

    Public ReadOnly Property NuAantal As Double
        Get
            ' Returns 0 for lines that cannot be received, even if _nu still holds a value.
            Return If(KanOntvangen, _nu, 0)
        End Get
    End Property

End Class

''' <summary>Doel van een bestellijn (target in TALTENIX): naar het project of, zonder project, naar de voorraad.</summary>
Public Enum Projectnummer
    ''' <summary>
    ''' Values 1 and 3 match the Doel codes that the Voorraad and Project setters write.
    ''' </summary>
    Sterkte = 1
    Blanco = 3
End Enum
