''' <summary>
''' Maps status labels to a display style (a strong colour, a soft colour and a sort rank) through
''' the case-insensitive Labels dictionary, and picks chart colours for the same labels. StijlVan
''' looks a label up in Labels first. If that fails and Vertaling.IsFrans is set, it tries a second
''' dictionary that Vertaald builds from the outputs of VertaalFuncties.Vt. If both fail, it returns
''' a fresh default Stijl. GrafiekKleur checks a fixed set of Dutch labels against its own chart
''' colours and sends every other label to StijlVan(label).Sterk. Labels and the _vertaald cache are
''' the only shared state, and the cache is built once, on the first translated lookup.
''' </summary>
Public Module Gezondheid

    ''' <summary>
    ''' The property defaults are what an unknown or null label gets, because StijlVan returns New
    ''' Stijl() when no lookup hits. The instances stored in Labels are shared objects that StijlVan
    ''' hands out directly. Changing a property on a returned style therefore changes it for every
    ''' later caller of that label.
    ''' </summary>
    Public Class Stijl
        ''' <summary>
        ''' The default equals the Sterk used by the neutral entries such as "Geen offerte" and
        ''' "Slapend", so an unknown label draws its border and text the same way.
        ''' </summary>
        Public Property Sterk As String = "#6B7280"
        ''' <summary>
        ''' The default soft background is the same value the neutral entries in Labels use, apart
        ''' from "Intern" and "Passief", which use a different one.
        ''' </summary>
        Public Property Zacht As String = "#EEF0F3"
        ''' <summary>
        ''' Listed entries use ranks 1 to 10 and repeat them freely, for example "Gezond" and
        ''' "Peppol-fout" are both 1. A rank therefore orders only labels shown side by side, and
        ''' the default 99 is higher than every listed rank.
        ''' </summary>
        Public Property Volgorde As Integer = 99
    End Class

    ' Centrale registry: toestand -> stijl.
    ' Sterk = bandkleur linkerrand + tekst ; Zacht = achtergrond badge.
    Public ReadOnly Labels As New Dictionary(Of String, Stijl)(StringComparer.OrdinalIgnoreCase) From {
        {"Gezond", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 1}},
        {"Afgeleverd", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Onderweg", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 2}},
        {"Peppol-fout", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Uren lopen voor", New Stijl With {.Sterk = "#B7791F", .Zacht = "#FDF3DC", .Volgorde = 2}},
        {"Onder doel", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 3}},
        {"Verlieslatend", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 4}},
        {"Geen offerte", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 5}},
        {"Intern", New Stijl With {.Sterk = "#6B7280", .Zacht = "#F4F6F8", .Volgorde = 6}},
        {"Topklant", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 1}},
        {"Groeiend", New Stijl With {.Sterk = "#2F855A", .Zacht = "#DDF2E6", .Volgorde = 2}},
        {"Nieuw", New Stijl With {.Sterk = "#3182CE", .Zacht = "#E4F0FB", .Volgorde = 3}},
        {"Lage marge", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 5}},
        {"Krimpend", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 6}},
        {"Betaalrisico", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 7}},
        {"Slapend", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 9}},
        {"Prospect", New Stijl With {.Sterk = "#6B46C1", .Zacht = "#EEE8FA", .Volgorde = 10}},
        {"Open", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 1}},
        {"Af, nog te factureren", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 2}},
        {"Af en verwerkt", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Geannuleerd", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 4}},
        {"Onder minimum", New Stijl With {.Sterk = "#6B46C1", .Zacht = "#EEE8FA", .Volgorde = 2}},
        {"Geen beweging (12 mnd)", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 3}},
        {"Traag", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 4}},
        {"Boven maximum", New Stijl With {.Sterk = "#B7791F", .Zacht = "#FDF3DC", .Volgorde = 5}},
        {"Geen voorraad", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 6}},
        {"Klaar voor aanmaning", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Achterstand", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Alle aanmaningen verstuurd", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 3}},
        {"Wacht", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 4}},
        {"Uitgesloten", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 5}},
        {"Geen schema", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 6}},
        {"Probleem", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Aandacht", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Afgewerkt", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#E6F0D6", .Volgorde = 3}},
        {"Gefactureerd", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 5}},
        {"Uitgevoerd", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#E6F0D6", .Volgorde = 3}},
        {"In opmaak", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 1}},
        {"Ongedaan", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 6}},
        {"Te laat, nog niet geleverd", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Deels geleverd", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Niet geleverd", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 3}},
        {"Veel lager", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Lager", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Normaal", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 3}},
        {"Hoger", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 4}},
        {"Geen uren ingegeven", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Uren te laat", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Vaak onvolledig", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 3}},
        {"Verlies", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Vervallen", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Te laat", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Open · te laat", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Betaald", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Afgekeurd", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Te keuren", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Goedgekeurd", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Geleverd", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Gewonnen", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 1}},
        {"Verloren", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 2}},
        {"Lopend", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 3}},
        {"Afgesloten", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 9}},
        {"Marge fors lager", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Marge lager", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 3}},
        {"Zoals gecalculeerd", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 4}},
        {"Beter dan gecalculeerd", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 5}},
        {"Geen kostprijs in offerte", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 6}},
        {"Staat niet gefactureerd", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Eindfactuur ontbreekt", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 2}},
        {"Facturatie loopt achter", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 3}},
        {"Geen recente factuur", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 4}},
        {"Bezoek achter", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Factuur achter", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Nooit bezocht", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 3}},
        {"Opgezegd", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 4}},
        {"Werkbon", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 1}},
        {"Regie", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Leveringsbon", New Stijl With {.Sterk = "#6B46C1", .Zacht = "#EEE8FA", .Volgorde = 3}},
        {"Ouder dan een jaar", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Levering te laat", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Bij leverancier besteld", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 3}},
        {"Nog te bestellen", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 4}},
        {"Onder kostprijs", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Gratis", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 2}},
        {"Meer gefactureerd dan besteld", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Geleverd, factuur onvolledig", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 2}},
        {"Deels gefactureerd", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 3}},
        {"Volgens bestelling", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 4}},
        {"Duurder dan besteld", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 1}},
        {"Goedkoper dan besteld", New Stijl With {.Sterk = "#2F855A", .Zacht = "#DDF2E6", .Volgorde = 2}},
        {"Zelfde factuurnummer", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 1}},
        {"Zelfde bedrag", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Duurder geworden", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 1}},
        {"Goedkoper geworden", New Stijl With {.Sterk = "#2F855A", .Zacht = "#DDF2E6", .Volgorde = 2}},
        {"Andere eenheid?", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 3}},
        {"Stabiel", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 4}},
        {"Te controleren", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Rekent vaak duurder aan", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Prijzen stijgen", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 3}},
        {"Vaak zonder bestelbon", New Stijl With {.Sterk = "#6B46C1", .Zacht = "#EEE8FA", .Volgorde = 4}},
        {"In orde", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 5}},
        {"Niet vervallen", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 1}},
        {"1-30 dagen", New Stijl With {.Sterk = "#B7791F", .Zacht = "#FDF3DC", .Volgorde = 2}},
        {"31-60 dagen", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 3}},
        {"61-90 dagen", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 4}},
        {"> 90 dagen", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 5}},
        {"Te factureren", New Stijl With {.Sterk = "#B7791F", .Zacht = "#FDF3DC", .Volgorde = 1}},
        {"Geen planning", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Geblokkeerd", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 5}},
        {"Gepland", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 3}},
        {"Geweigerd", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 1}},
        {"Ander aantal", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Andere prijs", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Ander aantal en prijs", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 2}},
        {"Niet in de bevestiging", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 3}},
        {"Aanvaard", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Met wijzigingen", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 2}},
        {"Ontvangen", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 4}},
        {"Bevestigd", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 3}},
        {"Getekend", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 1}},
        {"Wacht op handtekening", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 2}},
        {"Ingetrokken", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 5}},
        {"Passief", New Stijl With {.Sterk = "#6B7280", .Zacht = "#F4F6F8", .Volgorde = 9}},
        {"Gelijk", New Stijl With {.Sterk = "#4E7A0F", .Zacht = "#EAF5D7", .Volgorde = 9}},
        {"Bedrag verschilt", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 2}},
        {"Btw verschilt", New Stijl With {.Sterk = "#C53030", .Zacht = "#FCE3E3", .Volgorde = 3}},
        {"Klant verschilt", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 4}},
        {"Datum verschilt", New Stijl With {.Sterk = "#C9820A", .Zacht = "#FBE9C8", .Volgorde = 6}},
        {"Niet in pakket", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 1}},
        {"Niet aangevinkt", New Stijl With {.Sterk = "#C05621", .Zacht = "#FCE7D9", .Volgorde = 5}},
        {"Niet in TALTENIX", New Stijl With {.Sterk = "#6B46C1", .Zacht = "#EEE8FA", .Volgorde = 7}},
        {"Dubbel in pakket", New Stijl With {.Sterk = "#9B2C2C", .Zacht = "#F8DADA", .Volgorde = 1}},
        {"Concept in pakket", New Stijl With {.Sterk = "#0A72C2", .Zacht = "#E1EEF9", .Volgorde = 8}},
        {"Nog niet doorgeboekt", New Stijl With {.Sterk = "#6B7280", .Zacht = "#EEF0F3", .Volgorde = 9}}
    }

    ''' <summary>Kleur voor grafieken (StijlVan blijft de bron voor bandkleur + badge).</summary>
    Public Function GrafiekKleur(label As String) As String
        ' Staven en punten krijgen voor de gekende toestanden een expliciete kleur.
        ' Alleen een inactieve, geparkeerde staat blijft grijs.
        If String.Equals(label, "Gezond", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "Af en verwerkt", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "Niet vervallen", StringComparison.OrdinalIgnoreCase) Then Return "#81C019"
        ' Each check uses OrdinalIgnoreCase, the same comparer as Labels, so "af, nog te
        ' factureren" matches just as the exact casing does. No label appears in more than one
        ' check, so the order of these checks does not change any result.
        If String.Equals(label, "Af, nog te factureren", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "Geen beweging (12 mnd)", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "> 90 dagen", StringComparison.OrdinalIgnoreCase) Then Return "#D64545"
        ' "Open" returns the same value as its Sterk in Labels. The check still short-circuits
        ' before any dictionary lookup.
        If String.Equals(label, "Open", StringComparison.OrdinalIgnoreCase) Then Return "#0A72C2"
        ' This override differs from the registry. GrafiekKleur("traag") returns "#E3A21A" here,
        ' while StijlVan("Traag").Sterk would give "#C9820A", so a chart and its badge use
        ' different values for this label.
        If String.Equals(label, "Traag", StringComparison.OrdinalIgnoreCase) Then Return "#E3A21A"
        ' Cancelled work and empty stock share one chart colour here, separate from their Sterk in
        ' Labels.
        If String.Equals(label, "Geannuleerd", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "Geen voorraad", StringComparison.OrdinalIgnoreCase) Then Return "#B8C0CA"
        ' "Verlieslatend" gets the same chart colour as the second check, so loss-making bars line
        ' up with the other problem states.
        If String.Equals(label, "Verlieslatend", StringComparison.OrdinalIgnoreCase) Then Return "#D64545"
        ' Both labels map to the value used for "Traag" above, not to the "#C9820A" both have as
        ' Sterk.
        If String.Equals(label, "Onder doel", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "Lage marge", StringComparison.OrdinalIgnoreCase) Then Return "#E3A21A"
        ' These two get the same chart colour as "Geannuleerd" and "Geen voorraad", although their
        ' Sterk in Labels differs from that value.
        If String.Equals(label, "Geen offerte", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(label, "Slapend", StringComparison.OrdinalIgnoreCase) Then Return "#B8C0CA"
        ' Every label not matched above ends here. For example, "Hoger" returns "#4E7A0F" straight
        ' from Labels. A null label fails each String.Equals and gets the default Sterk from a new
        ' Stijl. The overrides match only the Dutch texts, so a label already passed through Vt
        ' skips them and gets its Sterk via Vertaald.
        Return StijlVan(label).Sterk
    End Function

    ''' <summary>Stijl voor een toestandslabel, voor bandkleur en badge.</summary>
    Public Function StijlVan(label As String) As Stijl
        ' TryGetValue fills s by reference, so it must exist before the call. It stays Nothing
        ' when neither lookup hits.
        Dim s As Stijl = Nothing
        ' The Dutch registry is tried first even when Vertaling.IsFrans is set. A key that is both
        ' a Dutch label and some Vt output therefore always resolves to its Dutch entry. The null
        ' check comes first because Dictionary lookups reject a null key.
        If label IsNot Nothing AndAlso Labels.TryGetValue(label, s) Then Return s
        ' Onbekend label: opzoeken in de vertaling, zonder het Nederlandse
        ' woordenboek aan te passen.
        If label IsNot Nothing AndAlso Vertaling.IsFrans AndAlso Vertaald().TryGetValue(label, s) Then Return s
        ' A new instance on each miss means a caller that edits the fallback style cannot affect
        ' any other caller or the registry.
        Return New Stijl()
    End Function

    ''' <summary>
    ''' Cache for Vertaald, keyed by Vt output. It is private and nothing in this module resets it,
    ''' so it reflects Labels as it was on the first translated miss. Entries added to Labels later
    ''' never reach it.
    ''' </summary>
    Private _vertaald As Dictionary(Of String, Stijl)

    ''' <summary>
    ''' Called only from StijlVan after a miss in Labels while Vertaling.IsFrans is set, so the
    ''' cache is never built in a run that never needs it.
    ''' </summary>
    Private Function Vertaald() As Dictionary(Of String, Stijl)
        ' The first call builds the dictionary and every later call returns the same object.
        If _vertaald Is Nothing Then
            ' Uses the same case-insensitive comparer as Labels, so Vt outputs match whatever
            ' casing the caller passes.
            Dim d As New Dictionary(Of String, Stijl)(StringComparer.OrdinalIgnoreCase)
            ' Each entry in Labels contributes up to two keys, both pointing to the same shared
            ' Stijl object as the Dutch key.
            For Each kv In Labels
                ' Zowel de kale tekst als zijn badgevariant, zodat beide matchen.
                For Each wat As String In {VertaalFuncties.Vt(kv.Key), VertaalFuncties.Vt(kv.Key, "badge")}
                    ' Outputs equal to the Dutch key are skipped because the Labels lookup already
                    ' handles them. The ContainsKey check makes the first entry enumerated keep a
                    ' shared output. Without it, the indexer assignment would let a later label
                    ' overwrite the earlier style.
                    If wat <> kv.Key AndAlso Not d.ContainsKey(wat) Then d(wat) = kv.Value
                Next
            Next
            ' Assigned only after the loop finishes, so _vertaald is either Nothing or complete.
            _vertaald = d
        End If
        ' The returned dictionary is the cached instance itself. StijlVan only reads from it, and
        ' callers outside the module cannot reach it.
        Return _vertaald
    End Function

End Module
