' Picks a document's house style by loading its stored settings and any company-specific variants,
' resolving the document's company only when those variants can matter, then passing base design,
' optional company layout and company id to Layoutsoorten.Kies.
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports Dapper

Partial Public Class SjabloonAfdrukken
    Implements IAfdrukken, IHuisstijlen

    Public Async Function KiesAsync(
        soort As DocumentSoort, sleutel As String, nummer As String
    ) As Task(Of (Huisstijl As Huisstijl, Personaliseren As Boolean)) Implements IHuisstijlen.KiesAsync
        Using db = Await _db.OpenAsync(Nothing)
            ' If the style table does not exist, the query returns an empty typed result instead
            ' of failing; LIKE also fetches rows whose soort starts with the key followed by "@".
            Dim rijen = (Await db.QueryAsync(Of (String, String))(
                $"
IF OBJECT_ID(N'TALTENIX.erp_huisstijl', N'U') IS NOT NULL
    SELECT soort, instellingen FROM TALTENIX.erp_huisstijl WHERE soort = @sleutel OR soort LIKE @bedrijven
ELSE
    SELECT CAST(NULL AS nvarchar(40)) AS soort, CAST(NULL AS nvarchar(max)) AS instellingen WHERE 1 = 0",
                New With {.sleutel = sleutel, .bedrijven = sleutel & "@%"}
            )).ToList
            Dim ontwerp = UitJson(rijen.FirstOrDefault(Function(r) r.Item1 = sleutel).Item2)

            ' Kies de layout die bij dit bedrijf hoort. Een layout per bedrijf wordt alleen
            ' toegepast als die voor het bedrijf van het document bewaard is — anders blijft de
            ' geselecteerde layoutsoort staan.
            Dim bedrijf_id = 0
            Dim layout As Huisstijl = Nothing
            ' The company lookup runs only for an existing per-company row or a PerBedrijf entry
            ' with non-empty Motor; otherwise bedrijf_id stays 0.
            If rijen.Any(Function(r) r.Item1 <> sleutel) OrElse If(ontwerp.PerBedrijf, New List(Of LayoutBedrijf)).Any(Function(x) x.Motor <> "") Then
                bedrijf_id = Await BedrijfVanAsync(db, sleutel, nummer, If(soort = DocumentSoort.Factuur, 2, 1))
                Dim sleutel_layout = Layoutsoorten.Sleutel(sleutel, bedrijf_id)
                ' A bedrijf_id of 0 or below matches nothing, so layout stays Nothing.
                Dim layout_toegekend = rijen.FirstOrDefault(Function(r) bedrijf_id > 0 AndAlso r.Item1 = sleutel_layout)
                If layout_toegekend.Item2 IsNot Nothing Then layout = UitJson(layout_toegekend.Item2)
            End If

            Return Layoutsoorten.Kies(ontwerp, layout, bedrijf_id)
        End Using
    End Function

End Class
