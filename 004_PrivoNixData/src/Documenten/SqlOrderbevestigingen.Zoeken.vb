' Runs the order-confirmation search and counts the filter choices for the list view against the
' order_customer table, joined to a status code table. It also holds small row types, one of which
' derives a cost and a price with a margin from its columns. Both queries take their WHERE from
' WaarSql plus LijstfilterSql.Waar, with the same column arguments. The search returns at most the
' requested number of rows. The filter counts return one row per facet value.
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Threading

Namespace Documenten

Partial Public Class SqlOrderbevestigingen
    Implements IOrderbevestigingen, IWeergavebron

    Partial Private Class OfferteItem

        Private _Prijstype As Integer
        Private _VasteHoeveelheid As Boolean

        Public Property Prijstype As Integer
            Get
                Return _Prijstype
            End Get
            Set(value As Integer)
                _Prijstype = value
            End Set
        End Property

        Public Property VasteHoeveelheid As Boolean
            Get
                Return _VasteHoeveelheid
            End Get
            Set(value As Boolean)
                _VasteHoeveelheid = value
            End Set
        End Property

        ''' <summary>
        ''' Kopieert de velden voor tijdelijk opslaan
        ''' </summary>
        Public Function MemberwiseCloneVoorKopie() As Object
            ' MemberwiseClone makes a shallow copy, so any reference-typed fields of the class are
            ' shared with the original rather than duplicated.
            Return MemberwiseClone()
        End Function

    End Class

    ''' <summary>
    ''' Each row carries three cost columns and three margin sets (M, E, O). ArtType decides which
    ''' cost and which margin set Kost and Prijs use.
    ''' </summary>
    Private Class ElementRij
        Public Property CompositionId As Integer
        Public Property Niveau As Integer
        Public Property SeqNr As Integer
        Public Property Ouder As Integer
        Public Property ArtType As Integer
        Public Property ArtId As Integer
        Public Property Code As String = ""
        Public Property Omschrijving As String = ""
        Public Property Aantal As Double
        Public Property Eenheid As String = ""
        Public Property Vast As Boolean

        Public Property KostMateriaal As Double
        Public Property KostMaterieel As Double
        Public Property KostOnderaanneming As Double

        Public Property M1 As Double
        Public Property M2 As Double
        Public Property M3 As Double
        Public Property E1 As Double
        Public Property E2 As Double
        Public Property E3 As Double
        Public Property O1 As Double
        Public Property O2 As Double
        Public Property O3 As Double

        Public ReadOnly Property Kost As Double
            Get
                ' ArtType 3 takes KostMaterieel and 4 takes KostOnderaanneming. Every other value,
                ' including 0, falls back to KostMateriaal.
                Select Case ArtType
                    Case 3
                        Return KostMaterieel
                    Case 4
                        Return KostOnderaanneming
                    Case Else
                        Return KostMateriaal
                End Select
            End Get
        End Property

        Public Function Prijs(prijstype As Integer) As Double
            Dim marges() As Double
            Select Case ArtType
                Case 3
                    ' Index 0 is a zero placeholder, so prijstype 1 to 3 indexes the matching
                    ' margin directly.
                    marges = {0, E1, E2, E3}
                Case 4
                    marges = {0, O1, O2, O3}
                Case Else
                    marges = {0, M1, M2, M3}
            End Select
            ' A prijstype outside 1 to 3 adds no margin. For example, Kost 100, prijstype 2 and M2
            ' = 25 give 100 * (1 + 25/100) = 125, while prijstype 0 gives 100.
            Return Kost * (1 + If(prijstype >= 1 AndAlso prijstype <= 3, marges(prijstype), 0) / 100)
        End Function

    End Class

    Private Class ReserveerRij
        Public Property Volgnr As Integer
        Public Property ArtId As Integer
        Public Property Code As String = ""
        Public Property Te As Double
        Public Property Al As Double
        Public Property Locatie As Integer?
        Public Property Positie As String = ""
        Public Property Vrij As Double
    End Class


    Public Async Function ZoekAsync(tekst As String, filter As OrderbevestigingFilter, maximum As Integer, Optional annuleer As CancellationToken = Nothing, Optional extra As Lijstfilter = Nothing) As Task(Of List(Of OrderbevestigingKort)) Implements IOrderbevestigingen.ZoekAsync

        ' A null search text becomes an empty string and is trimmed. The enum is cast to Integer
        ' so it binds as a plain @filter value.
        Dim parameters As New DynamicParameters(New With {maximum, .tekst = If(tekst, "").Trim(), .filter = CInt(filter)})
        ' TOP with this ORDER BY returns the newest order dates first, with the id breaking ties
        ' within one day. Referentie takes the customer reference, then the own reference, then an
        ' empty string. IsDoorgeboekt is set when any order line linked through invoice_id has a
        ' non-zero transfer_type; a NULL transfer_type counts as 0.
        Dim sql As String = $"
SELECT TOP (@maximum) o.id AS Nummer, CAST(o.[date] AS date) AS Datum, CAST(o.delivery_date AS date) AS Leverdatum, ISNULL(o.name, N'') AS Klant,
       COALESCE(NULLIF(o.ref_cust, N''), NULLIF(o.ref, N''), N'') AS Referentie, ISNULL(o.project_id, N'') AS ProjectId, ISNULL(o.dossier_id, N'') AS DossierId,
       ISNULL(c.descr_l1, N'') AS Status, ISNULL(o.total_price_vat_excl, 0) AS TotaalExcl,
       CAST(ISNULL(o.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(o.fl_cancelled, 0) AS bit) AS IsGeannuleerd,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = o.id AND ISNULL(l.transfer_type, 0) <> 0) THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt
FROM TALTENIX.order_customer AS o
LEFT JOIN {_db.Sys}code AS c ON c.code = 51 AND c.value = o.state{WaarSql()}{LijstfilterSql.Waar(extra, FilterVelden, "o.[date]", parameters, "f", "", "ISNULL(o.total_price_vat_excl, 0)", "o.fl_active", "o.id", "tekst")}
ORDER BY CAST(o.[date] AS date) DESC, o.id DESC"

        Using cn As SqlConnection = Await _db.OpenAsync(annuleer)
            ' Buffered mode reads all rows before the connection is disposed at End Using.
            Return (Await cn.QueryAsync(Of OrderbevestigingKort)(New CommandDefinition(sql, parameters, cancellationToken:=annuleer, flags:=CommandFlags.Buffered))).ToList()
        End Using

    End Function

    Public Async Function FilterKeuzesAsync(tekst As String, filter As OrderbevestigingFilter, extra As Lijstfilter, Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of FilterKeuze)) Implements IOrderbevestigingen.FilterKeuzesAsync

        Dim parameters As New DynamicParameters(New With {.tekst = If(tekst, "").Trim(), .filter = CInt(filter)})
        Dim codeView As String = $"
FROM TALTENIX.order_customer AS o
LEFT JOIN {_db.Sys}code AS c ON c.code = 51 AND c.value = o.state"
        ' The lambda builds the WHERE per facet, passing that facet's name as veld. Each call gets
        ' its own prefix (ft, fs), so the parameter names added by the two halves of the UNION ALL
        ' cannot clash.
        Dim waar = Function(veld As String, prefix As String) WaarSql() & LijstfilterSql.Waar(extra, FilterVelden, "o.[date]", parameters, prefix, veld, "ISNULL(o.total_price_vat_excl, 0)", "o.fl_active", "o.id", "tekst")
        ' Each branch groups the matching orders by one facet value and counts them. The Veld
        ' column tells the caller which facet a row belongs to.
        Dim sql As String = $"
SELECT N'Toestand' AS Veld, x.toestand AS Waarde, COUNT(*) AS Aantal {codeView}
CROSS APPLY (SELECT {ToestandSql} AS toestand) AS x{waar("Toestand", "ft")}
GROUP BY x.toestand
UNION ALL
SELECT N'Status', ISNULL(c.descr_l1, N''), COUNT(*) {codeView}{waar("Status", "fs")}
GROUP BY ISNULL(c.descr_l1, N'')"

        Using cn As SqlConnection = Await _db.OpenAsync(annuleer)
            Dim filterkeuzes = Await cn.QueryAsync(Of FilterKeuze)(New CommandDefinition(sql, parameters, cancellationToken:=annuleer, flags:=CommandFlags.Buffered))
            ' Results are grouped by facet, with the most frequent values first and ties ordered
            ' by value text.
            Return filterkeuzes.OrderBy(Function(k) k.Veld).ThenByDescending(Function(k) k.Aantal).ThenBy(Function(k) k.Waarde).ToList
        End Using

    End Function

End Class

End Namespace
