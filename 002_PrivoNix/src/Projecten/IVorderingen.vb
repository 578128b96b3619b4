' Declares the WerkSoort enum and the IVorderingen contract, whose members all return a Task and
' are mostly keyed by a string projectId. Dossiers, vorderingen, index months, reeks values, the
' Loonreeks and the Elektriciensreeks each come out of a read call and go back through a Bewaar
' call that takes the same type, so a caller reads, edits and saves whole objects. Both index
' import calls, ZoekIndexenOpInternetAsync and LeesAgoriaBestandAsync, return an IndexOphaling.
Namespace Projecten

   ''' <summary>
   ''' Aanneming and Bestek are aliases of Basis with the underlying value 1, so all three compare
   ''' equal; turning such a value into text may give any of the three names, so store and compare
   ''' it by number.
   ''' </summary>
   Public Enum WerkSoort
      Basis = 1
      Meerwerk = 2
      Extra = 3
      Aanneming = Basis
      Bestek = Basis
   End Enum

   Public Interface IVorderingen

      Function DossierAsync(projectId As String) As Task(Of Vorderingsdossier)

      Function BeschikbareOffertesAsync(projectId As String) As Task(Of List(Of ProjectOfferte))

      Function KoppelAsync(projectId As String, offerteId As String, soort As WerkSoort) As Task

      Function ZetSoortAsync(projectId As String, offerteId As String, soort As WerkSoort) As Task

      ''' <summary>
      ''' Unlike KoppelAsync, which returns a plain Task, OntkoppelAsync yields a String.
      ''' </summary>
      Function OntkoppelAsync(projectId As String, offerteId As String) As Task(Of String)

      Function BewaarDossierAsync(dossier As Vorderingsdossier) As Task

      Function VorderingAsync(projectId As String, nr As Integer) As Task(Of Vordering)

      Function NieuweVorderingAsync(projectId As String) As Task(Of Vordering)

      ''' <summary>
      ''' A vordering is addressed by projectId plus an Integer nr in VorderingAsync and
      ''' ZetGoedgekeurdAsync; saving yields an Integer.
      ''' </summary>
      Function BewaarVorderingAsync(v As Vordering) As Task(Of Integer)

      Function VerwijderLaatsteAsync(projectId As String) As Task(Of String)

      Function ZetGoedgekeurdAsync(projectId As String, nr As Integer, goed As Boolean) As Task


      Function IndexAsync(jaar As Integer, maand As Integer) As Task(Of IndexMaand)

      Function IndexenAsync(vanJaar As Integer, totJaar As Integer) As Task(Of List(Of IndexMaand))

      Function BewaarIndexenAsync(maanden As IEnumerable(Of IndexMaand)) As Task

      ''' <summary>
      ''' Takes a Loonreeks, the same type that LoonreeksAsync returns and BewaarLoonreeksAsync
      ''' stores.
      ''' </summary>
      Function ZoekIndexenOpInternetAsync(vanaf As Date, loon As Loonreeks) As Task(Of IndexOphaling)


      ' Loonreeks
      Function LoonreeksAsync() As Task(Of Loonreeks)

      Function BewaarLoonreeksAsync(loon As Loonreeks) As Task

      ' Indexreeksen
      Function ReeksWaardeAsync(reeks As String, jaar As Integer, maand As Integer) As Task(Of Double?)

      ''' <summary>
      ''' Returns GevondenIndex items, the type that BewaarReeksWaardenAsync takes back.
      ''' </summary>
      Function ReeksWaardenAsync(reeks As String, vanJaar As Integer, totJaar As Integer) As Task(Of List(Of GevondenIndex))

      Function BewaarReeksWaardenAsync(waarden As IEnumerable(Of GevondenIndex)) As Task


      ' Import vanuit Agoria
      Function LeesAgoriaBestandAsync(inhoud As Byte(), bestandsnaam As String) As Task(Of IndexOphaling)


      ' Elektriciensloon
      Function ElektriciensreeksAsync() As Task(Of Elektriciensreeks)

      Function BewaarElektriciensreeksAsync(e As Elektriciensreeks) As Task

   End Interface

End Namespace
