' Exchanges order data with suppliers: builds a CSV for an existing purchase order, reads a
' supplier confirmation from PDF or UBL XML bytes, and compares a confirmation with a stored
' order. CsvAsync and VergelijkAsync both load the order through SqlBestelbonnen on the shared _db
' and throw when the number is unknown.
Imports PrivoNix.Aankoop

Imports Dapper

Namespace Aankoop

  Partial Public Class SqlOrderkoppeling
    Implements IOrderkoppeling

#Region "EDI naar leverancier"

    Public Async Function CsvAsync(nummer As String) As Task(Of String) Implements IOrderkoppeling.CsvAsync
      Dim bestelbon = Await New SqlBestelbonnen(_db).HaalAsync(nummer)
      If bestelbon Is Nothing Then Throw New InvalidOperationException($"Bestelbon {nummer} bestaat niet.")

      Dim koppeling = Await KoppelingAsync(bestelbon.LeverancierId)
      ' A supplier without a link, or a link without a customer number, gives an empty customer
      ' number instead of failing.
      Dim klantnummer = If(koppeling?.Klantnummer, "")

      Return MaakCsv(bestelbon, klantnummer)
    End Function

#End Region

#Region "EDI van leverancier"

    Public Async Function LeesAsync(inhoud As Byte(), bestandsnaam As String) As Task(Of Leveranciersbevestiging) Implements IOrderkoppeling.LeesAsync
      Dim bevestiging As Leveranciersbevestiging

      If IsPdf(inhoud) Then
        ' Text extraction runs on a thread-pool thread, so the caller is not blocked while the PDF
        ' is parsed.
        Dim tekstregels = Await Task.Run(Function() PdfRegels(inhoud))

        Using connection = Await _db.OpenAsync()

          ' Candidate orders need an id of at least three characters. They must also be dated
          ' within 18 months or still have an untransferred line with more ordered than delivered.
          Dim kandidaten = (Await connection.QueryAsync(Of Kandidaat)("
SELECT o.id AS Nummer, ISNULL(r.name, N'') AS Leverancier, ISNULL(r.vat, N'') AS Btw
FROM TALTENIX.[order] AS o LEFT JOIN TALTENIX.relation AS r ON r.id = o.relation_id
WHERE LEN(o.id) >= 3 AND (o.[date] >= DATEADD(month, -18, GETDATE())
   OR EXISTS (SELECT 1 FROM TALTENIX.order_line AS l WHERE l.invoice_id = o.id AND ISNULL(l.quantity, 0) > ISNULL(l.quantity_delivered, 0)
              AND ISNULL(l.transfer_id, N'') = N'' AND ISNULL(l.transfer_type, 0) = 0))")).ToList

          bevestiging = LeesPdfTekst(tekstregels, kandidaten)

        End Using

      ElseIf IsXml(inhoud) Then
        bevestiging = LeesUbl(Text.Encoding.UTF8.GetString(inhoud))
      Else
        Throw New InvalidOperationException("Dit is geen PDF en geen XML. Een orderbevestiging lees je in als PDF of als UBL-bestand (XML).")
      End If

      ' The file name is set on both paths, and Nothing becomes an empty string.
      bevestiging.Bestandsnaam = If(bestandsnaam, "")
      Return bevestiging

    End Function

#End Region

#Region "Vergelijk"

    Public Async Function VergelijkAsync(nummer As String, bevestiging As Leveranciersbevestiging) As Task(Of List(Of BevestigingRij)) Implements IOrderkoppeling.VergelijkAsync
      Dim bestelbon = Await New SqlBestelbonnen(_db).HaalAsync(nummer)
      If bestelbon Is Nothing Then Throw New InvalidOperationException($"Bestelbon {nummer} bestaat niet.")

      ' Only confirmations of kind "PDF" get ZoekLijnen run on their text lines before the
      ' comparison.
      If bevestiging.Soort = "PDF" Then
        ZoekLijnen(bevestiging, bevestiging.Tekstregels, bestelbon)
      End If

      Return Vergelijk(bestelbon, bevestiging)
    End Function

#End Region

  End Class

End Namespace
