Namespace Dashboards
''' <summary>
''' Beschrijving van een onderzoeksbron ('dataset'): een gekende
''' combinatie van een lijst met filters, ordeningen en gegroepeerde
''' velden die het dashboard kan gebruiken. Puur contract.
''' </summary>
Public Class DatasetVeld
    ''' <summary>
    ''' Sleutel must be unique within one dataset; LijstVeld ties the field to a column key in the
    ''' FiLijst column config.
    ''' </summary>
    Public Property Sleutel As String = ""   ' unieke naam binnen dataset, bv. "Klant"
    Public Property Naam As String = ""     ' in te vullen, bv. "Klant"
    ''' <summary>
    ''' Soort is a free string; the values listed are not enforced here.
    ''' </summary>
    Public Property Soort As String = "tekst"          ' tekst | datum | oorsprong | magazijn | …
    Public Property LijstVeld As String = ""  ' veld-sleutel in de kolomconfig van FiLijst (bv. "Magazijnwaarde")
    Public Property Uitleg As String = ""              ' korte toelichting
End Class

''' <summary>
''' Het soort waarde (maat) dat een dataset levert: bedrag, aantal,
''' wachttijd, ...
''' </summary>
Public Class DatasetMaat
    Public Property Sleutel As String = ""   ' bv. "Bedrag"
    Public Property Naam As String = ""
    Public Property Formaat As String = "getal"        ' bedrag | tijd | tijdsduur | getal
    Public Property Uitleg As String = ""
    ''' <summary>
    ''' Defaults to True, so a measure is summed over the whole pool unless this is switched off.
    ''' </summary>
    Public Property Optelbaar As Boolean = True        ' kan het totaal over de hele pool tellen
    ''' <summary>
    ''' Kost and Aankoopwaarde default to False; a measure only counts as cost or as purchase value
    ''' when set.
    ''' </summary>
    Public Property Kost As Boolean            ' aankoopwaarde: telt mee als kost voor Marge
    Public Property Aankoopwaarde As Boolean   ' het verkoopbedrag overgenomen tegen aankoopwaarde — géén omzet (regio Voorraadstand)
End Class

''' <summary>
''' Samenstelling waarmee een dataset in een lijst wordt geopend:
''' welke interne module, welke lijst-keuze en welke opdrachtbalk-
''' sleutel.
''' </summary>
Public Class DatasetOpenen
    Public Property ModuleSleutel As String = ""          ' interne module, bv. "KlantenBeheer"
    ''' <summary>
    ''' Defaults to -1 rather than 0, since 0 is itself a valid choice (Alles) in most lists.
    ''' </summary>
    Public Property LijstKeuze As Integer = -1               ' keuze-eigenschap van de lijst, bv. Alles=0 in de meeste lijsten
    Public Property Balk As String = ""                    ' opdrachtbalk- of opdrachtsleutel die het onderzoek toont
End Class
End Namespace
