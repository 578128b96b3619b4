Namespace Beheer
''' <summary>
''' The value kind of an option; members take implicit values 0 to 7 in declaration order.
''' </summary>
Public Enum Optiesoort

    ' Ja/nee
    Vinkje

    ' Geheel getal, zoals een waarde, positie of aantal van iets
    Geheel

    ' Decimaal getal
    Getal

    ' Tekst
    Tekst

    ' Lange tekst
    LangeTekst

    ' Eén van de codes van een codesoort
    Keuze

    ' Dag en maand
    DagMaand

    ' Map op de (server)schijf
    Map

    Datum
    JaNee = Vinkje
    Decimaal = Getal
    Bedrag = Getal
    MeerdereRegels = LangeTekst
    Keuzelijst = Keuze
    Mapnaam = Map
End Enum
End Namespace
