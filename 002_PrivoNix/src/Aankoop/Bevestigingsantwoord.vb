Namespace Aankoop
''' <summary>
''' Explicit values 0 to 3; the default Ontvangen carries no delivery guarantee.
''' </summary>
Public Enum Bevestigingsantwoord
    ''' <summary>
    ''' Ontvangen, zonder leveringsgarantie
    ''' </summary>
    Ontvangen = 0

    ''' <summary>
    ''' Aanvaard, en levering wordt niet in vraag gesteld
    ''' </summary>
    Aanvaard = 1

    ''' <summary>
    ''' Gewijzigd, vb na onderhandeling of bij niet-beschikbaarheid
    ''' </summary>
    Gewijzigd = 2

    ''' <summary>
    ''' Geweigerd, op commerciële of technische gronden
    ''' </summary>
    Geweigerd = 3
    Onbekend = Ontvangen
    Bevestigd = Aanvaard
    Ja = Aanvaard
    Gedeeltelijk = Gewijzigd
    MetWijzigingen = Gewijzigd
    Wijziging = Gewijzigd
End Enum
End Namespace
