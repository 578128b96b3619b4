''' <summary>
''' De persoonlijke instellingen van TALTENIX op deze pc die de ERP mee leest (bestand van de offertes,
''' zie <see cref="OfferteOpties"/>).
''' </summary>
Public NotInheritable Class GebruikersInstellingenService

    ''' <summary>Waar de grote offertes staan: "Gedeeld" is de gedeelde map van de companies, anders de database.</summary>
    Public Property GroteOfferte As String = ""

    ''' <summary>Leest de instellingen; een ontbrekend bestand of een ontbrekende instelling geeft "".</summary>
    Public Shared Function Laden() As GebruikersInstellingenService
        Return New GebruikersInstellingenService With {
            .GroteOfferte = TaltenixGebruikersinstellingen.LeesTekst(OfferteOpties.Bestand, OfferteOpties.Scherm, "GroteOfferte")}
    End Function

End Class
