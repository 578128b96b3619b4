Namespace Lijsten
''' <summary>het filteren van een verzameling rijen in het geheugen volgens een Lijstfilter; `waarden` levert de waarde(n) van een veld voor een rij, `datum` de datum van een rij, `zonderVeld` laat de voorwaarden op dat veld buiten beschouwing</summary>
Public Module LijstfilterGeheugen

    Public Function Past(Of T)(rij As T, extra As Lijstfilter, waarden As Func(Of T, String, IEnumerable(Of String)), datum As Func(Of T, Date?), Optional zonderVeld As String = "") As Boolean
        ' without a filter every row passes.
        If extra Is Nothing Then Return True
        ' row values are trimmed, null counts as empty and case is ignored; the filter values
        ' themselves are not trimmed.
        Dim heeft = Function(veld As String, lijst As List(Of String)) waarden(rij, veld).Any(Function(w) lijst.Contains(If(w, "").Trim, StringComparer.OrdinalIgnoreCase))
        For Each paar In extra.Enkel
            ' skipping zonderVeld lets Keuzes count a field's values against the other fields
            ' only.
            If paar.Value.Count = 0 OrElse String.Equals(paar.Key, zonderVeld, StringComparison.OrdinalIgnoreCase) Then Continue For
            If Not heeft(paar.Key, paar.Value) Then Return False
        Next
        For Each paar In extra.Zonder
            If paar.Value.Count = 0 OrElse String.Equals(paar.Key, zonderVeld, StringComparison.OrdinalIgnoreCase) Then Continue For
            If heeft(paar.Key, paar.Value) Then Return False
        Next
        If datum IsNot Nothing Then
            Dim grens = extra.Datums(Date.Today)
            Dim d = datum(rij)
            ' once a bound is active, a row without a date never passes.
            If grens.Van IsNot Nothing AndAlso (d Is Nothing OrElse d.Value.Date < grens.Van.Value) Then Return False
            If grens.Tot IsNot Nothing AndAlso (d Is Nothing OrElse d.Value.Date > grens.Tot.Value) Then Return False
        End If
        Return True
    End Function

    ''' <summary>bepaalt per veld de mogelijke waarden met hun aantal, uit de rijen die aan de filter op de andere velden voldoen</summary>
    Public Function Keuzes(Of T)(rijen As IEnumerable(Of T), velden As IEnumerable(Of String), extra As Lijstfilter, waarden As Func(Of T, String, IEnumerable(Of String)), datum As Func(Of T, Date?)) As List(Of FilterKeuze)
        Dim l As New List(Of FilterKeuze)
        For Each v In velden
            Dim kandidaatrijen = rijen.Where(Function(r) Past(r, extra, waarden, datum, v))
            ' Distinct per row makes Aantal the number of rows, so a row holding a value twice
            ' counts once.
            l.AddRange(kandidaatrijen.SelectMany(Function(r) waarden(r, v).Select(Function(w) If(w, "").Trim).Distinct(StringComparer.OrdinalIgnoreCase)).GroupBy(Function(w) w, StringComparer.OrdinalIgnoreCase).Select(Function(gr) New FilterKeuze With {.Veld = v, .Waarde = gr.Key, .Aantal = gr.Count}))
        Next
        ' sorted by field, then most frequent value first, then by value.
        Return l.OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
    End Function

End Module
End Namespace
