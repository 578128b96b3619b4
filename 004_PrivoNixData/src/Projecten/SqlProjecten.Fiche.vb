' Builds the detailed sheet for one project id. It reads the short project record and runs the
' project analysis on it. It then fills the header and site address from one joined query, and the
' cost breakdowns from a batch of four result sets read in order. The coupling value comes from
' the cached field when that holds a value; otherwise it is fetched. If no project matches the id,
' the method returns Nothing.
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten
Imports Dapper

Namespace Projecten


  Partial Public Class SqlProjecten


    Public Async Function HaalAsync(id As String) As Task(Of ProjectFiche) Implements IProjecten.HaalAsync

      ' The coupling task starts before the connection opens, so the fetch can run alongside the
      ' project read. It is awaited only once a project has been found.
      Dim koppeling = If(_koppeling.HasValue, Task.FromResult(_koppeling.Value), KoppelingAsync())

      Dim kort As ProjectKort

      Using db = Await _db.OpenAsync(Nothing)
        Dim projecten = Await LeesAsync(db, id, Nothing)

        kort = projecten.FirstOrDefault

        If kort Is Nothing Then

          Return Nothing

        Else
          ' The analysis runs on the short record before the record is attached to the sheet, and
          ' it needs the coupling result.
          Projectanalyse.Bereken(kort, Instellingen, Await koppeling, Nothing)

          Dim p As New ProjectFiche
          p.Kort = kort

          ' The LEFT JOINs keep the project row when the customer, address text or delivery
          ' address is absent. ISNULL turns missing columns into empty strings or zero. The
          ' delivery address is joined only when the address sequence number is above zero, so
          ' MetLeveringsadres is true only in that case.
          Dim fiche = Await db.QueryFirstAsync(
          Of FicheKop)(
          "
SELECT ISNULL(r.ref, N'') AS KlantNummer, ISNULL(CAST(t.txt AS nvarchar(max)), N'') AS Adres, ISNULL(p.ref_cust, N'') AS ReferentieKlant,
       ISNULL(p.ref, N'') AS OnzeReferentie, ISNULL(p.user_crea, N'') AS AangemaaktDoor, p.ts_modif AS GewijzigdOp,
       ISNULL(p.user_modif, N'') AS GewijzigdDoor, ISNULL(p.yard_manager, 0) AS WerfleiderId,
       CAST(ISNULL(p.distance, 0) AS float) AS Afstand,
       CAST(CASE WHEN d.relation_id IS NULL THEN 0 ELSE 1 END AS bit) AS MetLeveringsadres,
       ISNULL(d.street, N'') AS LevStraat, ISNULL(d.zipcode, N'') AS LevPostcode, ISNULL(d.city, N'') AS LevGemeente,
       ISNULL(r.street, N'') AS KlantStraat, ISNULL(r.zipcode, N'') AS KlantPostcode, ISNULL(r.city, N'') AS KlantGemeente
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id LEFT JOIN TALTENIX.txt AS t ON t.txt_id = p.project_address
LEFT JOIN TALTENIX.relation_delivery AS d ON d.relation_id = p.relation_id AND d.seq_nr = p.project_address_seq_nr AND ISNULL(p.project_address_seq_nr, 0) > 0
WHERE p.id = @id",
          New With {Key .id = id})

          p.KlantNummer = fiche.KlantNummer
          ' Splits the address text on CR and LF, trims each line, drops blank lines and joins the
          ' rest with ", ". For example, "Kerkstraat 1" + CRLF + CRLF + " 9000 Gent " becomes
          ' "Kerkstraat 1, 9000 Gent".
          p.Adres = String.Join(", ", (fiche.Adres.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)).Select(Function(r) r.Trim).Where(Function(r) r <> ""))
          p.Afstand = fiche.Afstand

          ' The site address comes from the delivery address when there is one. Otherwise it falls
          ' back to the customer's address, but only when the free address text is empty. If
          ' neither applies, the site fields stay as the new sheet initialised them.
          If fiche.MetLeveringsadres Then

            p.WerfStraat = fiche.LevStraat
            p.WerfPostcode = fiche.LevPostcode
            p.WerfGemeente = fiche.LevGemeente

          ElseIf p.Adres = "" Then

            p.WerfStraat = fiche.KlantStraat
            p.WerfPostcode = fiche.KlantPostcode
            p.WerfGemeente = fiche.KlantGemeente

          End If

          p.ReferentieKlant = fiche.ReferentieKlant
          p.OnzeReferentie = fiche.OnzeReferentie
          p.AangemaaktDoor = fiche.AangemaaktDoor
          p.GewijzigdOp = fiche.GewijzigdOp
          p.GewijzigdDoor = fiche.GewijzigdDoor
          p.WerfleiderId = fiche.WerfleiderId


          ' The result sets must be read in the order of the SELECTs. The first holds cost per
          ' article type and source, with labour filed under type 2 and its transport under type
          ' 9. The monthly set signs invoiced amounts with Teken and skips rows dated on or before
          ' the cutoff.
          Using lezer = Await db.QueryMultipleAsync(
          $"
SELECT ISNULL(art_type, 0) AS Soort, ISNULL(source, 0) AS Bron, SUM(ISNULL(total_costprice, 0)) AS Kost
FROM TALTENIX.followup_cost WHERE project_id = @id GROUP BY ISNULL(art_type, 0), ISNULL(source, 0)
UNION ALL
SELECT 2, ISNULL(source, 0), SUM(ISNULL(total_costprice, 0)) FROM TALTENIX.followup_labor_analytical WHERE project_id = @id GROUP BY ISNULL(source, 0)
UNION ALL
SELECT 9, ISNULL(source, 0), SUM(ISNULL(total_transport_costprice, 0)) FROM TALTENIX.followup_labor_analytical WHERE project_id = @id GROUP BY ISNULL(source, 0);

SELECT v, SUM(kost) AS kost, SUM(verkoop) AS verkoop FROM (
    SELECT ISNULL(validation_type, 0) AS v, ISNULL(total_costprice, 0) AS kost, CASE WHEN invoice = 1 THEN ISNULL(total_salesprice, 0) ELSE 0 END AS verkoop
    FROM TALTENIX.followup_cost WHERE project_id = @id
    UNION ALL
    SELECT ISNULL(validation_type, 0), ISNULL(total_costprice, 0) + ISNULL(total_transport_costprice, 0),
           CASE WHEN invoice = 1 THEN ISNULL(total_salesprice, 0) + ISNULL(total_transport_salesprice, 0) ELSE 0 END
    FROM TALTENIX.followup_labor_analytical WHERE project_id = @id) AS x
GROUP BY v ORDER BY v;

SELECT Maand, SUM(Kost) AS Kost, SUM(Gefactureerd) AS Gefactureerd, SUM(Uren) AS Uren
FROM (
    SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1) AS Maand, ISNULL(total_costprice, 0) AS Kost, 0.0 AS Gefactureerd, 0.0 AS Uren
    FROM TALTENIX.followup_cost WHERE project_id = @id AND [date] > '19000101'
    UNION ALL
    SELECT DATEFROMPARTS(YEAR([date]), MONTH([date]), 1), ISNULL(total_costprice, 0) + ISNULL(total_transport_costprice, 0), 0.0, ISNULL(hours, 0)
    FROM TALTENIX.followup_labor_analytical WHERE project_id = @id AND [date] > '19000101'
    UNION ALL
    SELECT DATEFROMPARTS(YEAR(i.[date]), MONTH(i.[date]), 1), 0.0, {Teken} * ISNULL(il.quantity, 0) * ISNULL(il.unit_price, 0), 0.0
    FROM TALTENIX.invoice AS i JOIN TALTENIX.invoice_line AS il ON il.invoice_id = i.id AND il.[type] = i.[type]
    WHERE i.project_id = @id AND i.[date] > '19000101'
) AS x
GROUP BY Maand ORDER BY Maand;

SELECT COALESCE(e.name, NULLIF(l.name, N''), N'(onbekend)') AS Naam, SUM(ISNULL(l.hours, 0)) AS Uren, SUM(ISNULL(l.total_costprice, 0)) AS Kost
FROM TALTENIX.followup_labor_analytical AS l LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
WHERE l.project_id = @id
GROUP BY COALESCE(e.name, NULLIF(l.name, N''), N'(onbekend)') ORDER BY SUM(ISNULL(l.hours, 0)) DESC;",
          New With {Key .id = id})

            Dim rijen = Await lezer.ReadAsync(Of (soort As Integer, bron As Integer, kost As Double))(True)

            For Each rij In rijen

              ' Totals within half a cent of zero are skipped. For example, 0.004 and -0.003 are
              ' dropped, while 0.01 is kept.
              If Not (Math.Abs(rij.kost) < 0.005) Then

                p.PerBron.Add(New KostPerBron With {
                  .Soort = Projectanalyse.KostsoortNaam(rij.soort),
                  .Bron = Naam(Bronnen, rij.bron),
                  .Kost = rij.kost
                })

              End If

            Next

            With p

              ' The sales figure per validation type counts only lines marked for invoicing, and
              ' labour rows include their transport cost and sales.
              Dim perSoortWerk = Await lezer.ReadAsync(Of (validatie As Integer, kost As Double, verkoop As Double))(True)

              .PerValidatie = (From v In perSoortWerk
                               Select (Naam(Validaties, v.validatie), v.kost, v.verkoop)).ToList

              Dim maanden = Await lezer.ReadAsync(Of ProjectMaand)(True)

              .Maanden = maanden.ToList

              ' Employees come back sorted by hours, most first. A row without a linked employee
              ' uses the line's own name, or "(onbekend)" when that is empty.
              Dim medewerkers = Await lezer.ReadAsync(Of (Naam As String, Uren As Double, Kost As Double))(True)

              .Medewerkers = (
                  From x In medewerkers
                  Select (x.Naam, x.Uren, x.Kost)
                ).ToList

            End With

          End Using

          Return p

        End If

      End Using

    End Function

  End Class

End Namespace
