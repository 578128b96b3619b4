Namespace Documenten

''' <summary>
''' Facturenplan bij project.
''' </summary>
Public Class Facturenplan

  ''' <summary>
  ''' Defaults to an empty string, so it is only Nothing if explicitly assigned.
  ''' </summary>
  Public Property ProjectId As String = ""
  Public Property ProjectNaam As String = ""
  Public Property Klant As String = ""

  ''' <summary>
  ''' Het totale bedrag van de goedgekeurde bestellingen.
  ''' </summary>
  Public Property BedragBestelling As Double

  ''' <summary>
  ''' Het totaal van de swo's toegevoegd aan het plan: vermeerderend voor 'normale'
  ''' swo's en verminderend voor minderwerk swo's.
  ''' </summary>
  Public Property OffertesTotaal As Double

  ''' <summary>
  ''' Het project werkt met voorschotfacturen.
  ''' </summary>
  Public Property MetVoorschot As Boolean

  ''' <summary>
  ''' Het bedrag van de betaalde voorschotfactuur(en).
  ''' </summary>
  Public Property Voorschot As Double

  ''' <summary>
  ''' Het factuurnummer van de voorschotfactuur.
  ''' </summary>
  Public Property VoorschotFactuur As String = ""
  ''' <summary>
  ''' De voorschotfacturen zijn alle geheel of gedeeltelijk verrekend met andere facturen.
  ''' </summary>
  Public Property VoorschotVerrekend As Boolean

  ''' <summary>
  ''' Voortgangsfacturen, deelfacturen, op basis van percentages te factureren
  ''' van bestellingen en offertes.
  ''' </summary>
  Public Property Deelfacturen As Boolean

  ''' <summary>
  ''' De individuele factuurregels volgens een facturenplan.
  ''' </summary>
  Public Property Lijnen As List(Of Planlijn) = New List(Of Planlijn)

  ''' <summary>
  ''' Som van de geplande deelfacturen.
  ''' </summary>
  Public ReadOnly Property TotaalPlan As Double
    Get
      ' Sums every line, invoiced or not, and an empty list gives 0. Lijnen is settable, and
      ' setting it to Nothing makes this throw.
      Return Lijnen.Sum(Function(l) l.Bedrag)
    End Get
  End Property

  ''' <summary>
  ''' Het bedrag van alle uitgevoerde deelfacturen of andere betaalde facturen.
  ''' </summary>
  Public ReadOnly Property Gefactureerd As Double
    Get
      ' Only the Gefactureerd flag counts here. Factuur is not checked, so a flagged line without
      ' an invoice id is still included.
      Return Lijnen.Where(Function(l) l.Gefactureerd).Sum(Function(l) l.Bedrag)
    End Get
  End Property

End Class

''' <summary>
''' Regel van een facturenplan. Dit is bedoeld als basis bij het tot stand komen
''' van een deelfactuur, maar ook als afvint-lijstje bij afrekenen
''' met voorschotfacturen.
''' </summary>
Public Class Planlijn

#Region " Properties "
  Public Property Volgnr As Integer
  Public Property Omschrijving As String = ""
  Public Property Datum As Date?
  ''' <summary>
  ''' Percentage and Bedrag are stored independently, and nothing here derives one from the other.
  ''' </summary>
  Public Property Percentage As Double
  Public Property Bedrag As Double

  ''' <summary>
  ''' Er is een (deel)factuur gemaakt op basis van deze regel.
  ''' </summary>
  Public Property Gefactureerd As Boolean

  ''' <summary>
  ''' Deelfactuur, Data-id van de factuur waarop deze planlijn gefactureerd is.
  ''' </summary>
  Public Property Factuur As String = ""

#End Region ' Properties

End Class

End Namespace
