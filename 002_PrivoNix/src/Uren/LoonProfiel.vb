Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Globalization

Namespace Uren
''' <summary>
'''     Een <b>loon-profiel</b>: het bepaalt in welk formaat (scheidingsteken, decimaal
'''     teken, volgorde van kolommen, het veld waarmee een medewerker herkend wordt) en
'''     met welke looncodes (<see cref="Codes" />) een lijst met uren naar de
'''     loon-software wordt uitgevoerd.
''' </summary>
Public Class LoonProfiel
    ''' <summary>De kolommen die een profiel kan bevatten.</summary>
    Public Shared ReadOnly MogelijkeKolommen() As String = {
      "Werknemernummer", "Naam", "Datum", "Jaar", "Maand", "Code", "Looncode",
      "Omschrijving", "Uren", "Dagen", "Leeg"}

    ''' <summary>Het veld in <c>Users</c>, waarmee het profiel een medewerker herkent.</summary>
    Public Shared ReadOnly WerknemerVelden() As String = {"internalcode", "pers_registernr", "id"}

    ''' <summary>De naam van het profiel.</summary>
    Public Property Naam As String = "Algemeen"

    ''' <summary>Het scheidingsteken tussen de kolommen.</summary>
    Public Property Scheiding As String = ";"

    ''' <summary>Het decimale teken, ofwel ',' ofwel '.'.</summary>
    Public Property Decimaal As String = ","

    ''' <summary>De '.net'-formaat-tekenreeks voor de datum, bv. 'dd/MM/yyyy'.</summary>
    Public Property DatumFormaat As String = "dd/MM/yyyy"

    ''' <summary>Per dag of per periode.</summary>
    Public Property PerDag As Boolean = True

    ''' <summary>Geef de kolomnamen op de eerste lijn mee.</summary>
    Public Property MetKop As Boolean = True

    ''' <summary>De extensie van het loonbestand.</summary>
    Public Property Extensie As String = "csv"

    ''' <summary>De kolommen, uit <see cref="MogelijkeKolommen" />, in volgorde.</summary>
    Public Property Kolommen As New List(Of String) From {
      "Werknemernummer", "Naam", "Datum", "Code", "Uren"}

    ''' <summary>
    '''     Welk van de <see cref="WerknemerVelden" /> de medewerker in de loon-software
    '''     herkent.
    ''' </summary>
    Public Property WerknemerVeld As String = "internalcode"

    ''' <summary>
    '''     Per looncode de code in de loon-software.
    ''' </summary>
    Public Property Codes As New Dictionary(Of Integer, String)

    ''' <summary>
    '''     Geeft een lege code voor een looncode zonder code in <see cref="Codes" />,
    '''     in plaats van het nummer van de looncode.
    ''' </summary>
    Public Property ZonderCodeOverslaan As Boolean

    ''' <summary>
    '''     De code, in de loon-software, van de looncode <paramref name="looncode" />:
    '''     die uit <see cref="Codes" />, zonder spaties; anders leeg als
    '''     <see cref="ZonderCodeOverslaan" /> aan staat, en anders het nummer zelf.
    ''' </summary>
    Public Function Code(ByVal looncode As Integer) As String
        Dim c As String = Nothing
        ' A code that is empty or only spaces counts as missing. For example, with Codes {5: " A1
        ' "}, Code(5) gives "A1". Code(7) gives "7", or "" when ZonderCodeOverslaan is set. The
        ' number is formatted with the invariant culture, so the result does not depend on the
        ' machine's culture.
        Return If(Codes.TryGetValue(looncode, c) AndAlso Not String.IsNullOrWhiteSpace(c),
          c.Trim,
          If(ZonderCodeOverslaan, "",
          looncode.ToString(CultureInfo.InvariantCulture)))
    End Function
End Class
End Namespace
