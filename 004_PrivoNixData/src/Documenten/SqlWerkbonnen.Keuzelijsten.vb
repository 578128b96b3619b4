' Fills a WerkbonKeuzelijsten object with the pick lists for work orders in one database round
' trip: one batch of eight SELECTs goes out through a single QueryMultipleAsync call. The result
' sets are read back strictly in the order of the SELECTs. The first six become lists, and the
' last two are link rows merged into the contract objects already read.
Imports PrivoNix.Documenten
Imports PrivoNix.Relaties
Imports Dapper

Namespace Documenten

Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen

    ''' <summary>
    ''' Laadt alle keuzelijsten voor werkbonnen in één batch via Dapper's QueryMultipleAsync:
    ''' statussen, btw-codes, werknemers, arbeid, uursoorten en contracten. Elk contract
    ''' krijgt daarna de tarieven per werknemer en de opslag per uursoort.
    ''' </summary>
    Public Async Function KeuzelijstenAsync() As Task(Of WerkbonKeuzelijsten) Implements IWerkbonnen.KeuzelijstenAsync

        ' ISNULL turns NULL columns into 0 or an empty string. Employees get default transport 4
        ' when the column is NULL or 0. A labor item's code falls back to call_id when ref is
        ' empty. Only active, non-archived, named employees are returned.
        Dim sql = $"
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}code WHERE code = 57 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Code, ISNULL(percentage, 0) AS Percentage FROM {_db.Sys}vat_code ORDER BY id;
SELECT id AS Id, ISNULL(name, N'') AS Naam, ISNULL(salesPrice, 0) AS Uurprijs, ISNULL(labor_id, 0) AS ArbeidId,
       ISNULL(NULLIF(default_transport, 0), 4) AS StandaardVervoer, ISNULL(driver_sp, 0) AS KmBestuurder, ISNULL(passenger_sp, 0) AS KmPassagier,
       ISNULL(owncar_sp, 0) AS KmEigenWagen, ISNULL(driver_wop_sp, 0) AS KmBestuurderAlleen
FROM TALTENIX.employee WHERE ISNULL(fl_active, 1) <> 0 AND ISNULL(fl_archive, 0) = 0 AND ISNULL(name, N'') <> N'' ORDER BY name;
SELECT id AS Id, ISNULL(NULLIF(ref, N''), ISNULL(call_id, N'')) AS Code, ISNULL(descr_l1, N'') AS Omschrijving, ISNULL(unit, N'') AS Eenheid,
       ISNULL(sales_price_1, 0) AS Prijs, ISNULL(vat_code, 0) AS BtwCode,
       ISNULL(descr_l2, N'') AS Omschrijving2, ISNULL(descr_l3, N'') AS Omschrijving3, ISNULL(descr_l4, N'') AS Omschrijving4
FROM TALTENIX.labor ORDER BY descr_l1;
SELECT id AS Id, ISNULL(descr_l1, N'') AS Naam, ISNULL(factor_salesprice, 0) AS Opslag
FROM {_db.Sys}labor_type WHERE ISNULL(descr_l1, N'') <> N'' ORDER BY id;
SELECT id AS Id, ISNULL(name, N'') AS Naam FROM TALTENIX.[contract] ORDER BY name;
SELECT contract_id, employee_id, ISNULL(salesprice, 0) AS uur, ISNULL(transportcost, 0) AS km FROM TALTENIX.contract_employee;
SELECT contract_id, labor_type, ISNULL(percentage, 0) AS pct FROM TALTENIX.contract_labor_type;"

        ' The reader and the connection are both disposed when the Using block ends, so every
        ' result set must be read inside it.
        Using cn = Await _db.OpenAsync(), resultaten = Await cn.QueryMultipleAsync(sql)

            ' Lees de keuzelijsten in de volgorde van de query's.
            Dim totaal = New WerkbonKeuzelijsten()
            ' Each ReadAsync consumes the next result set, so reordering these calls would map
            ' columns onto the wrong types.
            totaal.Statussen = (Await resultaten.ReadAsync(Of Keuze)).ToList()
            totaal.BtwCodes = (Await resultaten.ReadAsync(Of BtwCode)).ToList()
            totaal.Werknemers = (Await resultaten.ReadAsync(Of Werknemer)).ToList()
            totaal.Arbeid = (Await resultaten.ReadAsync(Of Arbeid)).ToList()
            totaal.Uursoorten = (Await resultaten.ReadAsync(Of Uursoort)).ToList()

            ' The contracts are materialized as a list first because the two loops below change
            ' these same objects.
            totaal.Contracten = (Await resultaten.ReadAsync(Of Contract)).ToList()

            ' Vul per contract het uurtarief en de verplaatsingskost per werknemer in.
            For Each koppeling In Await resultaten.ReadAsync(Of (contractId As Integer, employeeId As Integer, salesprice As Double, transport As Double))
                ' A linear search per link row; rows whose contract is not in the list are
                ' skipped.
                Dim gevondenContract = totaal.Contracten.FirstOrDefault(Function(c) c.Id = koppeling.contractId)
                If gevondenContract IsNot Nothing Then
                    ' A row with contract 3, employee 12, uur 45 and km 0.3 sets Werknemers(12) of
                    ' contract 3 to (45, 0.3).
                    gevondenContract.Werknemers(koppeling.employeeId) = (koppeling.salesprice, koppeling.transport)
                End If
            Next

            ' Vul per contract de opslag per uursoort in.
            For Each opslag In Await resultaten.ReadAsync(Of (contractId As Integer, laborTypeId As Integer, percentage As Double))
                Dim opslagContract = totaal.Contracten.FirstOrDefault(Function(c) c.Id = opslag.contractId)
                If opslagContract IsNot Nothing Then
                    ' The key is the labor type id, the same Id as in the Uursoorten list.
                    opslagContract.Opslagen(opslag.laborTypeId) = opslag.percentage
                End If
            Next

            Return totaal

        End Using

    End Function

End Class

End Namespace
