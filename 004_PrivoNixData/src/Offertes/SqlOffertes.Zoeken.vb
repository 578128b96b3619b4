' Runs the offer search and builds the WHERE text used for filter choices. ZoekAsync combines
' FilterSql, LijstfilterSql.Waar and ZoekSql into one condition over the Basis query. It reads up
' to max rows into OfferteKort through Dapper. FilterKeuzeSql joins the same parts with the same
' argument order, so both places filter alike. The private classes ArtikelRij and OmzettingRij are
' plain row holders.
Imports System.Threading
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Offertes
Imports Dapper

Namespace Offertes
Partial Public Class SqlOffertes
    Implements IOffertes,
        IWeergavebron

#Region "Zoeken"

    Public Async Function ZoekAsync(zoek As String, filter As OffertesFilter, max As Integer, Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of OfferteKort)) _
        Implements IOffertes.ZoekAsync

        ' A Nothing search becomes an empty string and is trimmed. For example, " kast " gives
        ' @zoek = "kast" and @like = "%kast%".
        Dim zoektekst = If(zoek, "").Trim()
        ' The same DynamicParameters object goes to LijstfilterSql.Waar with prefix "f", so its
        ' parameters and @max, @zoek and @like end up in one set.
        Dim p As New DynamicParameters(New With {max, .zoek = zoektekst, .[like] = "%" & zoektekst & "%"})
        ' The empty field argument means no filter field is left out here, unlike in
        ' FilterKeuzeSql.
        Dim waar As String = FilterSql(filter) & LijstfilterSql.Waar(extra, FilterVelden, "o.Datum", p, "f", "",
            "o.Totaal", "o.Actief", "o.Id", "zoek")

        ' Basis is wrapped as derived table o, so the conditions and the ordering use o.* columns.
        ' The Opvolgen filter sorts by o.Opvolgen and then newest date. Every other filter sorts
        ' by newest date, with o.Id DESC breaking ties between equal dates.
        Dim sql = $"
SELECT TOP (@max) * FROM ({Basis()}) AS o
WHERE {waar}{ZoekSql}
ORDER BY {If(filter = OffertesFilter.Opvolgen, "o.Opvolgen, o.Datum DESC", "o.Datum DESC, o.Id DESC")};"

        ' Each call opens its own connection, which Using disposes. annuleer cancels both opening
        ' the connection and running the query.
        Using db = Await _db.OpenAsync(annuleer)
            ' ToList reads every row before the connection is disposed.
            Return (Await db.QueryAsync(Of OfferteKort)(New CommandDefinition(sql, p, cancellationToken:=annuleer))).ToList()
        End Using
    End Function

    ''' <summary>
    ''' De WHERE voor de keuzes van één filterveld: dezelfde voorwaarden als bij het zoeken, maar
    ''' zonder wat in dat veld zelf gekozen is.
    ''' </summary>
    Private Shared Function FilterKeuzeSql(filter As OffertesFilter, extra As Lijstfilter, p As DynamicParameters, veld As String, voorvoegsel As String) As String
        ' Differs from ZoekAsync in three ways: it passes the caller's veld and voorvoegsel,
        ' prefixes "WHERE ", and adds no TOP or ORDER BY.
        Return "WHERE " & FilterSql(filter) & LijstfilterSql.Waar(extra, FilterVelden, "o.Datum", p, voorvoegsel, veld,
            "o.Totaal", "o.Actief", "o.Id", "zoek") & ZoekSql
    End Function
#End Region

#Region "Hulpklassen"
    ''' <summary>
    ''' Holds one article row: costs, factors, five discounts and three selling prices for each of
    ''' four letters. String properties start as "" rather than Nothing.
    ''' </summary>
    Private Class ArtikelRij
        Public Property Code As String = ""

        Public Property AfbeeldingId As Integer

        Public Property Omschrijving As String = ""

        Public Property Eenheid As String = ""

        Public Property GroepId As Integer

        Public Property CatalogusId As Integer

        Public Property Uurkost As Double

        Public Property ArbeidId As Integer

        Public Property Norm As Double

        Public Property KostMateriaal As Double

        Public Property KostMaterieel As Double

        Public Property KostOnderaanneming As Double

        Public Property Projectfase As Integer

        Public Property Referentie As String = ""

        Public Property Merk As String = ""

        Public Property Leverancier As String = ""

        Public Property LeverancierId As Integer

        Public Property Url As String = ""

        Public Property FactorMateriaal As Double

        Public Property FactorArbeid As Double

        Public Property FactorMaterieel As Double

        Public Property FactorOnderaanneming As Double

        Public Property Korting1 As Double

        Public Property Korting2 As Double

        Public Property Korting3 As Double

        Public Property Korting4 As Double

        Public Property Korting5 As Double

        Public Property HeeftKinderen As Boolean

        Public Property Opmerking As Integer

        ''' <summary>
        ''' Maps group 1 to 5 onto Korting1 to Korting5. Any other group, such as 0 or 6, gives 0.
        ''' </summary>
        Public Overloads Function Korting(groep As Integer) As Double
            Dim k As Double
            Select Case groep
                Case 1
                    k = Korting1
                Case 2
                    k = Korting2
                Case 3
                    k = Korting3
                Case 4
                    k = Korting4
                Case 5
                    k = Korting5
                Case Else
                    k = 0
            End Select
            Return k
        End Function

        Public Property Vp1M As Double

        Public Property Vp2M As Double

        Public Property Vp3M As Double

        Public Property Vp1A As Double

        Public Property Vp2A As Double

        Public Property Vp3A As Double

        Public Property Vp1E As Double

        Public Property Vp2E As Double

        Public Property Vp3E As Double

        Public Property Vp1S As Double

        Public Property Vp2S As Double

        Public Property Vp3S As Double
    End Class

    ''' <summary>
    ''' Holds one row with search, replace and pair text plus creator and change date. GewijzigdOp
    ''' may be Nothing.
    ''' </summary>
    Private Class OmzettingRij
        Public Property Id As Integer

        Public Property Naam As String = ""

        Public Property Zoek As String = ""

        Public Property Vervang As String = ""

        Public Property Paren As String = ""

        Public Property AangemaaktDoor As String = ""

        Public Property GewijzigdOp As Date?
    End Class
#End Region

End Class
End Namespace
