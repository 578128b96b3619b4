' Books each distinct, non-blank bon in its own connection and transaction, collecting created
' invoices and skipped bons into one result. A numbering key conflict reruns that bon, up to five
' attempts. Numbers committed per (company, invoice type) are passed to later bons.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Documenten
Imports PrivoNix.Eigenschappen

Namespace Documenten
Partial Public Class SqlFacturen


  Private Async Function DoorboekenMetKeuzeAsync(bonnen As IEnumerable(Of String), facturatiebedrijf As Integer, keuze As List(Of Integer), Optional naarFactuur As String = "") As Task(Of DoorboekResultaat)

    ' Ontdubbel de bonreferenties
    Dim bonreferenties = bonnen.Where(Function(b) Not String.IsNullOrWhiteSpace(b)).Distinct(StringComparer.OrdinalIgnoreCase).ToList
    Dim resultaat As New DoorboekResultaat

    Dim meerdereBonnen As Boolean = bonreferenties.Count > 1
    Dim reedsGenummerd As New Dictionary(Of (Bedrijf As Integer, FactuurSoort As Integer), String)

    For Each bon In bonreferenties

      ' Opnieuw proberen bij een sleutelconflict in de nummering
      For poging As Integer = 1 To 5
        Using cn = Await _db.OpenAsync(Nothing)
          Using tx = cn.BeginTransaction

            Try
              ' The tuple holds the invoice number, its (company, type) key and a skip reason.
              Dim result = Await BonDoorboekenAsync(cn, tx, bon, facturatiebedrijf, meerdereBonnen, reedsGenummerd, keuze, If(naarFactuur, "").Trim)

              ' A non-empty reason undoes this bon's work and records it as skipped.
              If result.Item3 <> "" Then
                tx.Rollback()
                resultaat.Overgeslagen.Add((bon, result.Item3))

              Else
                tx.Commit()
                ' Only committed numbers enter the map, so a rolled-back bon passes nothing on.
                reedsGenummerd(result.Item2) = result.Item1
                ' Several bons can share one invoice; its number is listed once.
                If Not resultaat.Facturen.Any(Function(f) f.Item1 = result.Item1) Then
                  resultaat.Facturen.Add((result.Item1, CType(result.Item2.Item2, FactuurSoort)))
                End If
              End If


              Exit For

            Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
              ' Only conflicts before the fifth attempt land here; a fifth propagates, while
              ' earlier bons stay committed.
              tx.Rollback()
            End Try
          End Using
        End Using
      Next

    Next

    Return resultaat

  End Function

End Class
End Namespace
