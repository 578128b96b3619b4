' Imports a list of records under a profile, either as a dry run or for real, and sends each
' record to a row handler chosen by the profile's target ("relatie", "werkbon" or "eigen"). The
' result holds one outcome per row. VerwerkAsync can run a dry pass first. If that pass reports
' errors, it returns the dry-run result with the rows marked as skipped and writes nothing.
' LoopAsync creates a new Ronde for each pass, which holds the preloaded context and lookup caches
' shared by every row in that pass. KlantAsync resolves a customer from the first mapped key field
' that has a value.
Imports Dapper
Imports PrivoNix
Imports PrivoNix.Documenten
Imports PrivoNix.Eigen
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties
Imports Microsoft.Data.SqlClient

Namespace Importeren

    Partial Public Class ImportUitvoerder

        ' =====================================================================
        '  Ronde-gebonden status
        ' =====================================================================

        Private Class Ronde
            Public Velden As List(Of ImportVeld)
            Public Eigen As EigenTabel
            Public EigenRijen As List(Of EigenRij)
            Public Keuzes As RelatieKeuzelijsten
            Public Werkbonkeuzes As WerkbonKeuzelijsten
            Public ReadOnly Gezien As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Public ReadOnly BtwGezien As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ''' <summary>
            ''' Customer lookups keyed as "deel|waarde" and filled by KlantAsync,
            ''' case-insensitively, so "klantnummer|A1" and "KLANTNUMMER|a1" share one entry and one
            ''' query per pass.
            ''' </summary>
            Public ReadOnly Klanten As New Dictionary(Of String, (Id As Integer, Naam As String, Fout As String))(StringComparer.OrdinalIgnoreCase)
            Public ReadOnly Artikels As New Dictionary(Of String, Artikel)(StringComparer.OrdinalIgnoreCase)
        End Class

        Private Class RelatieTreffer
            Public Property Id As Integer
            Public Property Naam As String = ""
            Public Property Gearchiveerd As Boolean
        End Class

        Private Class SubUitkomst
            Public Nieuw As Integer
            Public Bijgewerkt As Integer
            Public ReadOnly Meldingen As New List(Of String)()
        End Class

        ' =====================================================================
        '  Verwerking
        ' =====================================================================

        Public Async Function VerwerkAsync(p As ImportProfiel, records As IList(Of ImportRecord),
                                           schrijven As Boolean) As Task(Of ImportUitkomst)

            ' Eerst proefdraaien + nakijken: met fouten mag nooit geïmporteerd worden.
            If schrijven AndAlso p.EerstNakijken Then
                ' The dry pass runs with schrijven False. If it has no errors its result is
                ' discarded and the records are processed a second time with writing on.
                Dim proef = Await LoopAsync(p, records, False)
                If proef.Fouten > 0 Then
                    ' The flags are cleared so the result reads as a finished run in which nothing
                    ' was done, not as a preview.
                    proef.Proef = False
                    proef.NietsGedaan = True
                    For Each r In proef.Rijen
                        r.Proef = False
                        ' Rows that already failed keep their action and message. Every other row
                        ' becomes "overgeslagen", and the error notice is put in front of any
                        ' message it already had.
                        If r.Actie <> MapFout Then
                            r.Actie = "overgeslagen"
                            r.Melding = "Niet geïmporteerd: er zijn fouten in het bestand." &
                                        If(r.Melding <> "", " " & r.Melding, "")
                        End If
                    Next
                    Return proef
                End If
            End If

            ' Reached when not writing, when checking first is off, or when the dry pass found
            ' zero errors.
            Return Await LoopAsync(p, records, schrijven)
        End Function

        Private Async Function LoopAsync(p As ImportProfiel, records As IList(Of ImportRecord),
                                         schrijven As Boolean) As Task(Of ImportUitkomst)
            Dim uitkomst As New ImportUitkomst() With {.Proef = Not schrijven}
            Dim ronde As New Ronde()

            ' Context vooraf laden.
            If p.Doel = "eigen" Then
                ' The table name must match exactly. If it is missing, the pass ends with a
                ' message and no rows at all.
                ronde.Eigen = (Await _services.EigenTabellen.TabellenAsync(True, Nothing)).FirstOrDefault(Function(t) t.Naam = p.EigenTabel)
                If ronde.Eigen Is Nothing Then
                    uitkomst.Melding = $"De eigen tabel '{p.EigenTabel}' bestaat niet (meer)."
                    Return uitkomst
                End If
                ' Loads up to 1000000 rows of the own table once, so the row handlers can use them
                ' without querying per record.
                ronde.EigenRijen = Await _services.EigenTabellen.RijenAsync(ronde.Eigen.Id, Nothing, Nothing, 1000000, Nothing)
            End If
            ' For targets other than "eigen", ronde.Eigen is still Nothing at this point.
            ronde.Velden = ImportVelden.Voor(p.Doel, ronde.Eigen)

            For Each r In records
                Dim ru As ImportRijUitkomst
                ' A failure in one record becomes an error row, so the remaining records are still
                ' processed.
                Try
                    Select Case p.Doel
                        Case "relatie" : ru = Await RelatieRijAsync(p, ronde, r, schrijven)
                        Case "werkbon" : ru = Await WerkbonRijAsync(p, ronde, r, schrijven)
                        Case "eigen" : ru = Await EigenRijAsync(p, ronde, r, schrijven)
                        Case Else : ru = Fout(r, "", $"Onbekend doel '{p.Doel}'.")
                    End Select
                Catch ex As Exception
                    ru = Fout(r, "", "Onverwachte fout: " & ex.Message)
                End Try
                ' Set after the handler returns, so it overrides whatever the handler put in
                ' Proef.
                ru.Proef = Not schrijven
                uitkomst.Rijen.Add(ru)
            Next
            Return uitkomst
        End Function

        ' =====================================================================
        '  Document-zoeken
        ' =====================================================================

        Private Async Function KlantAsync(p As ImportProfiel, ronde As Ronde,
                                          r As ImportRecord) As Task(Of (Id As Integer, Naam As String, Fout As String))
            ' Zoekt de klant van een werkbon/offerte: eerst op klant-id en klantnummer, dan
            ' btw-nummer, e-mail en naam. Het resultaat wordt per koppelwaarde onthouden.
            For Each deel In {"klantid", "klantnummer", "klantbtw", "klantemail", "klantnaam"}
                Dim waarde = MappedValue(p, r, deel)
                ' An empty mapped value moves on to the next key field in the fixed order.
                If waarde = "" Then Continue For
                Dim sleutel = deel & "|" & waarde
                Dim treffer As (Id As Integer, Naam As String, Fout As String) = (0, "", "")
                ' A cached result is reused even when it holds an error. Example: two rows with
                ' klantnummer "1001" cause only one ZoekKlantAsync call.
                If Not ronde.Klanten.TryGetValue(sleutel, treffer) Then
                    treffer = Await ZoekKlantAsync(deel, waarde)
                    ronde.Klanten(sleutel) = treffer
                End If
                ' The first non-empty key field decides the outcome. Later fields are not tried,
                ' even when this lookup failed.
                Return treffer
            Next
            ' Only reached when all five mapped key values are empty.
            Return (0, "", "De klant ontbreekt in deze rij (geen klantnummer, btw-nummer, e-mail of naam).")
        End Function

    End Class

End Namespace
