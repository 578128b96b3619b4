''' <summary>
''' Defines the setting keys for the estimate screen, a table that pairs most keys with a caption,
''' default and help text, and a second table of the sub-options for changing same articles. Lees
''' looks up a key's default in the first table and reads the user's value through
''' TaltenixGebruikersinstellingen, and Zet writes a value back as text. Both use the same file,
''' screen name and "UserSettings" section, so a value written by Zet is the one Lees finds.
''' </summary>
Public Module OfferteOpties
    Public Const Bestand = "EstimateSettings.xml"
    Public Const Scherm = "FEstimate"
    Public Const OmschrijvingOvernemen = "CopyDescriptions" 'vinkje voor Instellingstabel: Omschrijvingen overnemen uit Bib
    Public Const AfbeeldingOvernemen = "CopyPics"
    Public Const PostSelecteren = "SelectPost"
    Public Const GeenNummering = "DisableAutoNumbering"
    Public Const ElementenVet = "ShowElementsBold"
    Public Const ZelfdeArtikels = "ChangeSameArticles" 'vinkje hoofdvenster: aanpassingen gelijktijdig voor zelfde artikelen toepassen:
    Public Const ZelfdeKost = "ChangeSameArticlesCPMMO" 'Aanpassingen ook doorvoeren voor: kostprijs materiaal, onderaanneming, materieel
    Public Const ZelfdeUurkost = "ChangeSameArticlesCPLabor" 'Aanpassingen ook doorvoeren voor: uurkost
    Public Const ZelfdeNorm = "ChangeSameArticlesNorm" 'Aanpassingen ook doorvoeren voor: referentienorm
    Public Const ZelfdeAantal = "ChangeSameArticlesQty" 'Aanpassingen ook doorvoeren voor: aantal
    Public Const ArtikelnrDoorboeken = "TransferCallId" 'Artikelnummer ipv positie doorboeken
    Public Const Max255 = "DescrMax255"

    ''' <summary>
    ''' Callers of Alle get the rows in this order, and the rows with empty fields carry no key. The
    ''' four same-article sub-option keys are not in this table, so they appear only in ZelfdeWat.
    ''' </summary>
    Private _Alle() As (Key As String, Caption As String, [Default] As Boolean, Help As String) = {
        (OmschrijvingOvernemen, "Omschrijvingen bib overnemen", True, "Een artikel uit de bibliotheek komt met zijn omschrijving en eenheid."),
        (AfbeeldingOvernemen, "Afbeeldingen bib overnemen", True, "De afbeelding van het artikel komt mee met de post."),
        (PostSelecteren, "Automatisch post selecteren", True, "Enkel in TALTENIX: een nieuwe lijn is meteen een post. In de ERP kies je het soort met de knoppen."),
        (GeenNummering, "Autonummering uitschakelen", False, "Lijnen invoegen, verplaatsen of verwijderen hernummert de posities niet."),
        (ElementenVet, "Post met middelen in het vet", True, "Posten met middelen (elementen) staan vet."),
        (ZelfdeArtikels, "Artikelen met dezelfde artikelnummers gelijktijdig aanpassen", False, "Pas je een post aan, dan ook de andere posten met hetzelfde artikel (niet de vergrendelde)."),
        ("", "", False, ""),
        (ArtikelnrDoorboeken, "Artikelnr ipv positie doorboeken", True, "Bij doorboeken naar een orderbevestiging of werkvoorbereiding komt de artikelcode in de lijn, anders de positie."),
        ("", "", False, ""),
        (Max255, "Omschrijving max. 255 karakters", False, "Omschrijvingen worden ingekort tot 255 tekens.")
    }
    ''' <summary>
    ''' Returns the array itself, not a copy, so a caller that assigns to an element changes the
    ''' table for every later caller and for Lees.
    ''' </summary>
    ReadOnly Property Alle As (Key As String, Caption As String, [Default] As Boolean, Help As String)()
        Get
            Return _Alle
        End Get
    End Property

    Private _ZelfdeWat() As (Key As String, Caption As String) = {
        (ZelfdeKost, "kostprijs materiaal, materieel en onderaanneming"),
        (ZelfdeUurkost, "uurkost"),
        (ZelfdeNorm, "norm"),
        (ZelfdeAantal, "hoeveelheid")
    }
    ''' <summary>
    ''' Like Alle, this hands out the module's own array.
    ''' </summary>
    Public ReadOnly Property ZelfdeWat As (Key As String, Caption As String)()
        Get
            Return _ZelfdeWat
        End Get
    End Property

    Public Function Lees(naam As String) As Boolean
        ' A key that is not in _Alle, such as ZelfdeNorm, yields the default tuple, so its
        ' fallback is False.
        Dim default_ = Alle.FirstOrDefault(Function(o) o.Key = naam).Default
        Return TaltenixGebruikersinstellingen.Lees(Bestand, Scherm, naam, default_, "UserSettings")
    End Function
    Public Sub Zet(naam As String, waarde As Boolean)
        ' True is stored as "1" and False as "0".
        TaltenixGebruikersinstellingen.ZetTekst(Bestand, Scherm, naam, If(waarde, "1", "0"), "UserSettings")
    End Sub
End Module
