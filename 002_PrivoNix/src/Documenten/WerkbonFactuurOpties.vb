Namespace Documenten

  ''' <summary>
  ''' Keuzes voor het samenstellen van een factuur uit een werkbon: kopinhoud, welke
  ''' lijnen worden gefactureerd en hoe. Puur gegevensobject.
  ''' </summary>
  Public Class WerkbonFactuurOpties

    ''' <summary>Een totaalbedrag voor het materiaal op factuur.</summary>
    Public Property MateriaalAlsTotaal As Boolean

    Public Property UrenAlsTotaal As Boolean

    Public Property OmschrijvingNaarMemo As Boolean

    ''' <summary>De id's van de gekozen materiaallijnen.</summary>
    Public Property Materiaallijnen As HashSet(Of Integer)

    ''' <summary>
    ''' Like Materiaallijnen, this has no initializer, so it is Nothing until a caller assigns a
    ''' set.
    ''' </summary>
    Public Property Urenlijnen As HashSet(Of Integer)

    ''' <summary>
    ''' Only the work order number, the start date and the per-line labour description start as
    ''' True; every other header field is off unless chosen.
    ''' </summary>
    Public Property KopWerkbonnummer As Boolean = True

    Public Property KopStartdatum As Boolean = True

    Public Property KopEinddatum As Boolean

    Public Property KopProject As Boolean

    Public Property KopOnderhoudscontract As Boolean

    Public Property KopProjectadres As Boolean

    Public Property KopOnzeReferentie As Boolean

    Public Property KopUwReferentie As Boolean

    Public Property KopWerkomschrijving As Boolean

    ''' <summary>Een eigen tekst op de factuurkop.</summary>
    Public Property KopEigenTekst As String = ""

    Public Property AlgemeenTotaal As Boolean

    Public Property VerplaatsingAlsTotaal As Boolean

    Public Property MedewerkerPerLijn As Boolean

    Public Property ArbeidsomschrijvingPerLijn As Boolean = True

    ''' <summary>De gekozen omzetrekening.</summary>
    Public Property Omzetrekening As String = ""

  End Class

End Namespace
