Imports PrivoNix.Beheer

Namespace Personeel

    ''' <summary>De werknemersfiches: werknemer_naw + werknemer.</summary>
    Public Interface IPersoneel

        ''' <summary>Werknemersfiches zoeken op naam, voornamen, functie.</summary>
        Function ZoekAsync(tekst As String, filter As WerknemerFilter) As Task(Of List(Of WerknemerKort))

        ''' <summary>Een werknemer ophalen.</summary>
        Function HaalAsync(id As Integer) As Task(Of BeheerFiche)

        ''' <summary>Een nieuwe werknemersfiche maken.</summary>
        Function NieuwAsync() As Task(Of BeheerFiche)

        ''' <summary>Een werknemersfiche bewaren.</summary>
        ''' <param name="metPrijzen">Waarden in pvp en kostprijs al of niet bewaren</param>
        Function BewaarAsync(fiche As BeheerFiche, metPrijzen As Boolean) As Task(Of Relaties.BewaarResultaat)

        ''' <summary>Een werknemer actief of passief zetten.</summary>
        Function ZetActiefAsync(id As Integer, actief As Boolean) As Task

        ''' <summary>Volgende beschikbare werknemersnummer.</summary>
        Function VolgendNummerAsync() As Task(Of String)

        ''' <summary>De keuzelijsten van het werknemersscherm.</summary>
        Function KeuzelijstenAsync() As Task(Of Dictionary(Of String, List(Of Relaties.Keuze)))

        ''' <summary>De rechten van een gebruiker op de werknemersfiches.</summary>
        Function RechtenAsync(gebruikerId As Integer) As Task(Of (Prijzen As Boolean, InArchief As Boolean))

        ''' <summary>Overzichtgegevens van een werknemer.</summary>
        Function OverzichtAsync(id As Integer) As Task(Of WerknemerOverzicht)

    End Interface


    ''' <summary>Welke werknemers een personeelslijst weergeeft.</summary>
    Public Enum WerknemerFilter
        ''' <summary>Enkel actieve werknemers.</summary>
        Actief
        ''' <summary>Inactieve werknemers.</summary>
        Passief
        ''' <summary>Alle</summary>
        Alle
        ''' <summary>Werknemers die aandacht vragen.</summary>
        Aandacht
        Alles = Alle
        Techniekers = Alle
        InActief = Passief
        Geschikt = Aandacht
        KeuringOfUitdienst = Aandacht
    End Enum

End Namespace
