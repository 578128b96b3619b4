' Saves a purchase order through a helper that writes inside a transaction the caller supplies,
' after rejecting orders that have no supplier or that have an incomplete line. Each attempt opens
' its own connection and transaction.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten

Namespace Aankoop
Partial Public Class SqlBestelbonnen
    Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

#Region "Transactionele CRUD"
    ''' Geeft (Nummer, Fout) terug. Runt in eigen transactie; bij een
    ''' sleutelconflict op een nieuw nummer wordt tot vijf keer opnieuw geprobeerd.
    Public Async Function BewaarAsync(b As Bestelbon) As Task(Of (String, String)) Implements IBestelbonnen.BewaarAsync
        If b.LeverancierId = 0 Then Return (b.Nummer, "Kies eerst een leverancier.")
        For Each l In b.Lijnen
            ' A line with no article passes only if its description or its code has non-blank
            ' text; a null is treated as blank.
            If l.ArtId = 0 AndAlso If(l.Omschrijving, "").Trim() = "" _
               AndAlso If(l.Code, "").Trim() = "" Then
                Return (b.Nummer, "Een lijn zonder artikel heeft een omschrijving nodig.")
            End If
        Next
        For poging = 1 To 5
            Using db = Await _db.OpenAsync()
                Using tx = db.BeginTransaction()
                    Try
                        Dim r = Await BewaarInTransactieAsync(db, tx, b)
                        ' A non-empty error text from the helper rolls back any partial writes,
                        ' and the error is still returned to the caller.
                        If r.Item2 <> "" Then tx.Rollback() Else tx.Commit()
                        Return r
                    Catch ex As Exception When b.Nummer = "" AndAlso Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                        tx.Rollback()
                    End Try
                End Using
            End Using
        Next
        Return (b.Nummer, "Geen vrij nummer gevonden; probeer opnieuw.")
    End Function
#End Region

End Class
End Namespace
