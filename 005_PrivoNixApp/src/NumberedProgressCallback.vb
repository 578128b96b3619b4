''' <summary>Meldt een genummerde stap: nummer, tekst en of ze klaar is.</summary>
Public Delegate Sub NumberedProgressCallback(Of TNummer, TTekst, TKlaar)(nummer As TNummer, tekst As TTekst, klaar As TKlaar)
