Imports Dapper

Namespace Routes

''' <summary>Eén adres met afstand tot het bedrijf, opgehaald om het
''' op listings te tonen. <see cref="Volgnr"/> = 0 voor het klantadres zelf,
''' het sequentieel volgnummer voor een leveringsadres.</summary>
Public Class AfstandAdres
    Public Property RelatieId As Integer
    Public Property Volgnr As Integer
    Public Property Relatie As String = ""
    Public Property Naam As String = ""
    Public Property Straat As String = ""
    Public Property Postcode As String = ""
    Public Property Gemeente As String = ""
    Public Property Landcode As String = ""
    Public Property Afstand As Double
    ''' <summary>Het adres als routeadres, voor aanmaak van woon-werk-lijnen.</summary>
    Public Function AlsRouteadres() As Routeadres
        Return Routeadres.Van(Straat, Postcode, Gemeente, Landcode)
    End Function
End Class

''' <summary>SQL toegang van woon-werkverkeersafstanden: klantadressen (met
''' hun leveringsadressen) ophalen om uitgerekend te worden en de berekende
''' lengtes wegschrijven op het klant- of leveringsadres of op een project.</summary>
Public Class SqlAfstanden

    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(ByVal db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>Adressen om de afstand van uit te rekenen: klantadressen, of
    ''' (<paramref name="metLeveringsadressen"/>) ook de actieve leveringsadressen van
    ''' die klanten. Met <paramref name="relatieIds"/> enkel de gekozen relaties,
    ''' zonder alle klanten (archief uitgesloten). <paramref name="enkelZonderAfstand"/> beperkt
    ''' tot adressen waarvan de kolom nog leeg (0) is. Opgehaald wordt het volledige
    ''' adres, als routeadres herbruikbaar voor de lijnaanmaak.</summary>
    Public Async Function AdressenAsync(ByVal relatieIds As IList(Of Integer),
                                        ByVal metLeveringsadressen As Boolean,
                                        ByVal enkelZonderAfstand As Boolean) As Task(Of List(Of AfstandAdres))
        Dim sys = _db.SchemaPrefix
        ' Nothing selects all non-archived customers. Any list, even an empty one, filters on id
        ' only, so archived or non-customer relations are returned when listed.
        Dim filter = If(relatieIds Is Nothing,
            "ISNULL(r.tp_customer, 0) <> 0 AND ISNULL(r.archive, 0) = 0", "r.id IN @ids")
        ' The filter applies to both halves. Delivery rows come only with @metAdressen = 1. A
        ' missing or 0 country falls back to country value 1. The ORDER BY covers the whole union,
        ' and Volgnr 0 puts the customer address before its delivery addresses.
        Dim sql = $"
SELECT r.id AS RelatieId, 0 AS Volgnr, ISNULL(r.name, N'') AS Relatie, N'' AS Naam,
       ISNULL(r.street, N'') AS Straat, ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente,
       ISNULL(lc.descr_l1, N'') AS Landcode, CAST(ISNULL(r.distance, 0) AS float) AS Afstand
FROM TALTENIX.relation AS r
LEFT JOIN {sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
WHERE {filter} AND (@enkelZonder = 0 OR ISNULL(r.distance, 0) = 0)
UNION ALL
SELECT d.relation_id, d.seq_nr, ISNULL(r.name, N''), ISNULL(d.name, N''),
       ISNULL(d.street, N''), ISNULL(d.zipcode, N''), ISNULL(d.city, N''),
       ISNULL(lc.descr_l1, N''), CAST(ISNULL(d.distance, 0) AS float)
FROM TALTENIX.relation_delivery AS d
JOIN TALTENIX.relation AS r ON r.id = d.relation_id
LEFT JOIN {sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(d.country, 0), 1)
WHERE @metAdressen = 1 AND {filter} AND ISNULL(d.fl_active, 0) <> 0 AND (@enkelZonder = 0 OR ISNULL(d.distance, 0) = 0)
ORDER BY Relatie, RelatieId, Volgnr"
        Using c = Await _db.OpenAsync()
            Dim overzicht = Await c.QueryAsync(Of AfstandAdres)(sql,
                New With {.ids = If(relatieIds, New List(Of Integer)).DefaultIfEmpty(-1).ToList(),
                          .metAdressen = If(metLeveringsadressen, 1, 0), .enkelZonder = If(enkelZonderAfstand, 1, 0)},
                commandTimeout:=60)
            Return overzicht.ToList()
        End Using
    End Function

    ''' <summary>Schrijft een afstand terug op een klantadres
    ''' (<paramref name="volgnr"/> = 0) of leveringsadres, enkel als die kolom
    ''' nog de <paramref name="vorige"/> waarde heeft.</summary>
    Public Async Function ZetVanzelfAsync(ByVal relatieId As Integer, ByVal volgnr As Integer,
                                          ByVal km As Double, ByVal vorige As Double) As Task(Of Boolean)
        ' Volgnr 0 always targets the customer row, so a delivery address with seq_nr 0 cannot be
        ' written here.
        Dim sql = If(volgnr = 0,
            "UPDATE TALTENIX.relation SET distance = @km WHERE id = @rel AND ISNULL(distance, 0) = @vorige",
            "UPDATE TALTENIX.relation_delivery SET distance = @km WHERE relation_id = @rel AND seq_nr = @nr AND ISNULL(distance, 0) = @vorige")
        Using c = Await _db.OpenAsync()
            ' Negative distances are stored as 0. A NULL column matches vorige = 0. False means no
            ' single row still held vorige, for example because it was changed meanwhile or
            ' removed.
            Dim n = Await c.ExecuteAsync(sql, New With {.km = Math.Max(0, km), .rel = relatieId, .nr = volgnr, .vorige = vorige})
            Return n = 1
        End Using
    End Function

    ''' <summary>Schrijft de afstand terug op een project, enkel als de kolom
    ''' nog de <paramref name="vorige"/> waarde heeft.</summary>
    Public Async Function ZetProjectVanzelfAsync(ByVal projectId As String, ByVal km As Double, ByVal vorige As Double) As Task(Of Boolean)
        Using c = Await _db.OpenAsync()
            ' Same rule as for addresses: negative km becomes 0, and the write succeeds only while
            ' the column still holds vorige.
            Dim n = Await c.ExecuteAsync("UPDATE TALTENIX.project SET distance = @km WHERE id = @projectId AND ISNULL(distance, 0) = @vorige",
                New With {.km = Math.Max(0, km), .projectId = projectId, .vorige = vorige})
            Return n = 1
        End Using
    End Function

    ''' <summary>Schrijft uitgerekende lengtes terug op klant- (volgnr 0) of
    ''' leveringsadres, in één transactie, met wijzigingsdatum en gebruiker.
    ''' Geeft het aantal effectief aangepaste rijen.</summary>
    Public Async Function BewaarAsync(ByVal rijen As IEnumerable(Of (RelatieId As Integer, Volgnr As Integer, Afstand As Double))) As Task(Of Integer)
        Dim lijst = rijen.ToList()
        ' An empty input opens no connection.
        If lijst.Count = 0 Then Return 0
        Dim wie = _db.Gebruiker
        wie = If(wie, "")
        ' A null user is stored as an empty string, and longer names are cut to 15 characters.
        If wie.Length > 15 Then wie = wie.Substring(0, 15)
        Dim aangepast = 0
        Using c = Await _db.OpenAsync()
            Using tx = c.BeginTransaction()
                For Each r In lijst
                    If r.Volgnr = 0 Then
                        ' These updates overwrite without checking the previous value. Rows not
                        ' found add 0, so the result can be below the input count.
                        aangepast += Await c.ExecuteAsync(
                            "UPDATE TALTENIX.relation SET distance = @km, ts_modif = GETDATE(), user_modif = @wie WHERE id = @rel",
                            New With {.km = Math.Max(0, r.Afstand), .wie = wie, .rel = r.RelatieId}, tx)
                    Else
                        aangepast += Await c.ExecuteAsync(
                            "UPDATE TALTENIX.relation_delivery SET distance = @km, ts_modif = GETDATE(), user_modif = @wie WHERE relation_id = @rel AND seq_nr = @nr",
                            New With {.km = Math.Max(0, r.Afstand), .wie = wie, .rel = r.RelatieId, .nr = r.Volgnr}, tx)
                    End If
                Next
                ' Only reached after every update; an exception leaves the transaction
                ' uncommitted, and disposing it rolls everything back.
                tx.Commit()
            End Using
        End Using
        Return aangepast
    End Function

End Class

End Namespace
