Imports PrivoNix.Beheer
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer
    Partial Public Class SqlBeheer : Implements IBeheer

#Region "Ophalen (nieuwe) fiche"

        Public Async Function NieuwAsync(soort As BeheerSoort, groepId As Integer, catalogusId As Integer, groepType As Integer) As Task(Of BeheerFiche) Implements IBeheer.NieuwAsync

            Dim definitie = BeheerDefinities.Van(soort)
            Dim fiche = New BeheerFiche

            ' Every column in the definition gets a key with a type-based default. The ContainsKey
            ' checks below rely on these keys.
            For Each v In definitie.Velden
                Select Case v.Soort
                    Case VeldSoort.Geheel, VeldSoort.Getal, VeldSoort.Valuta
                        fiche.Waarden(v.Kolom) = 0
                    Case VeldSoort.Boolean
                        fiche.Waarden(v.Kolom) = False
                    Case VeldSoort.Datum
                        fiche.Waarden(v.Kolom) = Nothing
                    Case Else
                        fiche.Waarden(v.Kolom) = ""
                End Select
            Next

            Dim btwDefault As Integer
            Using db = Await _db.OpenAsync()
                ' NULLIF followed by ISNULL turns a system VAT code of 0 or NULL into 1, so a new
                ' record never gets 0 as its default VAT code.
                btwDefault = Await db.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(NULLIF(vat_code, 0), 1) FROM {_db.Sys}[system]")
            End Using

            If fiche.Waarden.ContainsKey("vat_code") Then fiche.Waarden("vat_code") = btwDefault

            If fiche.Waarden.ContainsKey("date") Then fiche.Waarden("date") = Date.Today
            If fiche.Waarden.ContainsKey("group_id") Then fiche.Waarden("group_id") = groepId
            If fiche.Waarden.ContainsKey("catalog_id") Then fiche.Waarden("catalog_id") = catalogusId

            Select Case soort
                Case BeheerSoort.Artikel
                    ' These keys are set without a ContainsKey check, so they are added even when
                    ' the definition has no such field.
                    fiche.Waarden("norm") = 1.0
                    fiche.Waarden("unit") = "uur"

                Case BeheerSoort.Bibliotheek
                    fiche.Waarden("fl_show_in_library") = True

                Case BeheerSoort.Diensttype
                    fiche.Waarden("type_id") = groepType

                    For Each v In {"salesprice_1", "salesprice_2", "salesprice_3"}
                        fiche.Waarden(v) = 1.0
                    Next

            End Select

            Return fiche
        End Function


#End Region

#Region "Opslaan en wissen"

        Public Async Function BewaarAsync(soort As BeheerSoort, fiche As BeheerFiche) As Task(Of BewaarResultaat) Implements IBeheer.BewaarAsync
            Dim definitie = BeheerDefinities.Van(soort)

            ' haal informatie op over de vorm van de tabel waarin de gegevens moeten worden opgeslagen
            Dim schema = Await SchemaAsync(definitie.Tabel)
            Dim schoneFiche = Opgekuist(definitie, schema, fiche)

            ' Controleer invullen

            Dim groepType = If(soort = BeheerSoort.Diensttype, schoneFiche.Geheel("type_id"), 0)

            ' Validation runs on the cleaned record. A non-empty message stops the save before any
            ' database write.
            Dim melding = Await ControleerAsync(definitie, schoneFiche, groepType)
            If melding <> "" Then Return New BewaarResultaat With {.Id = schoneFiche.Id, .Fout = melding}

            ' kostprijzen zijn verborgen voor gebruikers die er niet toe gemachtigd zijn
            Dim verbergKostprijzen = _db.KostprijzenVerborgen

            ' Column names are deduplicated case-insensitively. When cost prices are hidden, those
            ' columns are left out, so they keep their stored values. Of the read-only fields only the
            ' computed cost fields are written; the price date of materials is set by the update itself.
            Dim velden = definitie.Velden _
                .Where(Function(v) (Not v.AlleenLezen OrElse v.Kost) AndAlso (Not verbergKostprijzen OrElse v.Kost = False)) _
                .[Select](Function(v) v.Kolom) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .ToList

            ' type_id wordt niet opgeslagen
            velden.RemoveAll(Function(k) k.Equals("type_id", StringComparison.OrdinalIgnoreCase))

            ' Bij elementen die in de elementenboom voorkomen worden de kostprijzen niet overschreven
            If soort = BeheerSoort.Element AndAlso schoneFiche.Id <> 0 Then
                Using db = Await _db.OpenAsync()
                    Dim inBoom = Await db.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.element_tree WHERE element_id = @Id", New With {.id = schoneFiche.Id})
                    ' If the element appears even once in the element tree, every costprice*
                    ' column is excluded from the write.
                    If inBoom > 0 Then velden.RemoveAll(Function(k) k.StartsWith("costprice", StringComparison.OrdinalIgnoreCase))
                End Using
            End If

            ' Bij periodieke (terugkerende) boekingen wordt de datum niet bijgewerkt
            If soort = BeheerSoort.PeriodiekeBoeking Then velden.Remove("date")

            ' Id 0 marks a new record and leads to an insert. Any other Id leads to an update.
            Return If(schoneFiche.Id = 0,
                Await VoegToeAsync(definitie, schema, schoneFiche, velden, groepType),
                Await WijzigAsync(definitie, schema, schoneFiche, velden))
        End Function


#End Region

    End Class
End Namespace
