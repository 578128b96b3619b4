Imports PrivoNix.Relaties

Namespace Afdrukken

    ''' <summary>
    ''' Kenmerken die de afdrukken van de verscheidene documenten beinvloeden.
    ''' </summary>
    ''' <remarks>
    ''' Aangezien niet iedereen alle bovenstaande kenmerken wenst af te drukken kunnen ze aan en uitgezet worden bij het afdrukken,
    ''' Onderstaand object bevat voor ieder kenmerk een eigenschap. In de proc's van de objecten waar deze eigenschap terug te vinden zit
    ''' waarde gebruik om tijdens het afdrukken de juiste afdrukformule of gegevens te selecteren.
    ''' </remarks>
    Public Class AfdrukOpties

        Public Property PrijzenVerbergen As Boolean

        Public Property CodeLeverancier As Boolean

        ''' <summary>
        ''' Keyed by the Naam of an entry in OfferteAfdruk.Keuzes. A missing key means that choice's
        ''' Standaard applies.
        ''' </summary>
        Public Property Offerte As Dictionary(Of String, Boolean) = New Dictionary(Of String, Boolean)

        Public Property VorderingSoort As Integer = 1

        Public Property EnkelGewijzigdePosten As Boolean

    End Class

    ''' <summary>
    ''' Een afdrukkeuze is slechts informatief aangebracht in de afdrukopties dialoogvenster. 
    ''' Als de gebruiker aanpassingen heeft aangebracht dan worden die teruggeschreven in de XML-parameters die de afdrukopties onthouden.
    ''' </summary>
    Public Class OfferteAfdrukKeuze
        Public Property Naam As String = ""
        Public Property Formule As String = ""
        Public Property Tekst As String = ""
        Public Property Standaard As Boolean 'Of deze keuze standaard wordt ingesteld
    End Class


    Public Module OfferteAfdruk

        ''' <summary>
        ''' Naam is the key used in AfdrukOpties.Offerte and must be unique, since Aan takes the
        ''' first match. These entries are shared by all callers and their properties are settable,
        ''' so changing one changes it for everyone.
        ''' </summary>
        Private _Keuzes As IReadOnlyList(Of OfferteAfdrukKeuze) = New List(Of OfferteAfdrukKeuze) From {
            K("PrintPos", "VwPosition", "Positie", True),
            K("PrintDescr", "VwDescr", "Omschrijving", True),
            K("PrintArtNr", "VwArtNr", "Artikelnummer", True),
            K("PrintMT", "VwMeasuringType", "Meetstaattype (VH, FF, ...)", False),
            K("PrintQty", "VwQuantity", "Hoeveelheid", True),
            K("PrintUnit", "VwUnit", "Eenheid", True),
            K("PrintUnitPrice", "VwUnitPrice", "Eenheidsprijs", True),
            K("PrintTotPriceByItem", "VwTotalPriceByItem", "Totaalprijs per post", False),
            K("PrintPriceMat", "VwPriceMaterial", "Prijs materiaal", False),
            K("PrintPriceLab", "VwPriceLabor", "Prijs arbeid", False),
            K("PrintPicture", "VwPicture", "Foto's", False),
            K("PrintTitleTotal", "VwTitleTotal", "Totaal per titel", True),
            K("PrintOverview", "VwOverview", "Titeloverzicht", True),
            K("PrintTotalExcl", "VwTotalExcl", "Totaal excl. btw", True),
            K("PrintVatTotal", "VwVatTotal", "Totaal btw", True),
            K("PrintTotalIncl", "VwTotalIncl", "Totaal incl. btw", True),
            K("PrintVATCode", "VwVATCode", "Btw-code per post", False),
            K("PrintElement", "VwElement", "Samenstelling van elementen", False),
            K("PrintCompositionUnitPrices", "VwCompositionUnitPrices", "Eenheidsprijzen van de samenstelling", False),
            K("NewPageAfterBeginText", "NewPageAfterBeginText", "Nieuwe pagina na de begintekst", False),
            K("NoNewPageBeforeEndTotals", "VwNoNewPageBeforeEndTotals", "Geen nieuwe pagina voor de eindtotalen", False),
            K("OnlyTitles", "VwOnlyTitles", "Enkel titels", False),
            K("PrintNotApproved", "VwNotApproved", "Niet goedgekeurde posten", False),
            K("PrintTitleQty", "VwTitleQty", "Hoeveelheid van de titel", False),
            K("PrintTaxes", "VwShowTaxes", "Taksen (Recupel, Bebat, Auvibel)", False),
            K("PrintPrint", "VwPrint", "Ook lijnen die niet afgedrukt worden", False)}

        ''' <summary>
        ''' Returns the same list instance on every call, without making a copy.
        ''' </summary>
        Public ReadOnly Property Keuzes() As IReadOnlyList(Of OfferteAfdrukKeuze)
            Get
                Return _Keuzes
            End Get
        End Property

        Private Function K(naam As String, formule As String, tekst As String, standaard As Boolean) As OfferteAfdrukKeuze
            Return New OfferteAfdrukKeuze With {.Naam = naam, .Formule = formule, .Tekst = tekst, .Standaard = standaard}
        End Function

        ''' <summary>
        ''' Zoek de instelling op maar neem, als er geen is, de standaard
        ''' </summary>
        Public Function Aan(opties As AfdrukOpties, naam As String) As Boolean

            Dim waarde As Boolean

            ' A stored value wins even when it is False. If the options object or its dictionary
            ' is Nothing, the default below is used.
            If opties IsNot Nothing AndAlso opties.Offerte IsNot Nothing AndAlso opties.Offerte.TryGetValue(naam, waarde) Then Return waarde

            ' Throws InvalidOperationException when naam is not one of the Keuzes, so callers must
            ' pass a listed Naam.
            Return Keuzes.First(Function(x) x.Naam = naam).Standaard

        End Function

    End Module

End Namespace
