' Marks invoices as booked and compares sales between the ERP and an external accounting package.
' DoorgeboektAsync sets the booked flag for each given document key. VergelijkVerkoopAsync loads
' sales from both sides over a widened period, compares them for the requested range, logs a
' summary and returns the rows.
Imports PrivoNix.Boekhouding
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Boekhouding
Partial Public Class SqlBoekhouding
    Implements IBoekhouding
    Public Async Function DoorgeboektAsync(documenten As IList(Of Documentsleutel)) As Task Implements IBoekhouding.DoorgeboektAsync

        Using cn As SqlConnection = Await _db.OpenAsync
            ' ISNULL(type, 1) makes a row without a type match a key whose Soort is 1.
            Dim sql = "UPDATE TALTENIX.invoice SET fl_booked_in_cubic = 1 WHERE id = @Id AND ISNULL(type, 1) = @Soort"

            ' Dapper runs the statement once per list element, so an empty list updates nothing.
            Await cn.ExecuteAsync(sql, documenten.Select(Function(d) New With {.id = d.Id, .soort = d.Soort}).ToList)
        End Using


    End Function

    Public Async Function VergelijkVerkoopAsync(bedrijf As Integer, van As Date, tot As Date, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VergelijkRij)) Implements IBoekhouding.VergelijkVerkoopAsync
        Dim boekhouding = Await StekkerAsync(bedrijf)
        Dim koppeling = boekhouding.Item2

        Dim stekker As IPakketStekker = boekhouding.Item1

        ' Both sides are widened by 31 days, so a one-month range loads about three months of
        ' data.
        Dim periodeVan = van.Date.AddDays(-31)
        Dim periodeTot = tot.Date.AddDays(31)

        Dim verkoopPakket = Await stekker.VerkoopInPakketAsync(periodeVan, periodeTot, annuleer)
        Dim verkoopErp = Await VerkoopAsync(bedrijf, periodeVan, periodeTot, True, annuleer)

        ' The comparison gets the unwidened van and tot together with the widened data sets.
        Dim vergelijk = VerkoopVergelijken.Vergelijk(verkoopErp, verkoopPakket, van, tot, stekker.Beschrijving.Naam)

        ' The log entry always records Ok = True, with the comparison summary as its message.
        Await LogAsync(koppeling, "Vergelijken", $"{van:yyyy-MM-dd} - {tot:yyyy-MM-dd}",
                              New BoekhoudResultaat With {.Ok = True, .Melding = VerkoopVergelijken.Samenvatting(vergelijk)})

        Return vergelijk
    End Function

End Class
End Namespace
