' Declares scan lookups, EAN linking, and moving scanned lines to a werkbon or a location. All
' write calls return a String.
Namespace Voorraad

   Public Interface IScannen

      ''' <summary>
      ''' When locatieId is omitted it is 0.
      ''' </summary>
      Function ZoekCodeAsync(code As String, Optional locatieId As Integer = 0) As Task(Of ScanArtikel)

      Function KoppelEanAsync(artId As Integer, ean As String) As Task(Of String)

      ' Foutieve werkbonnen verbeteren
      Function WerkbonOkAsync(werkbon As String) As Task(Of String)

      ''' <summary>
      ''' Takes an IList of ScanLijn, the same line type that VerplaatsAsync uses.
      ''' </summary>
      Function NaarWerkbonAsync(werkbon As String, lijnen As IList(Of ScanLijn)) As Task(Of String)

      Function VerplaatsAsync(naarLocatie As Integer, naarPlaats As String, lijnen As IList(Of ScanLijn)) As Task(Of String)

   End Interface

End Namespace
