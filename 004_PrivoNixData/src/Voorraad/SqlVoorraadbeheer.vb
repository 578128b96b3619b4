' Reads and changes stock for the Taltenix database: shared SQL fragments build the stock list,
' two helpers prepare library matching, and the public methods save or delete locations and
' places, book movements, transfers and counts. Kern selects LaatsteBeweging from alias h and
' Besteld from alias b without defining them, so it only runs once Basis (real aggregates over
' stock_history and open order lines) or Licht (OUTER APPLY rows of NULL) appends those aliases.
' Toestand refers to alias o, so the stock query must be wrapped as a derived table named o; its
' CASE picks the first match, so Aantal 0 with Minimum 5 gives 1, not 2. Every write method first
' checks its input locally and returns a Dutch message without touching the database; otherwise it
' hands a lambda taking a connection and transaction (c, tx) to MetIdAsync or InTransactieAsync,
' which calls one stored procedure through Dapper. Movement, transfer and count methods return an
' empty string on success.
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Voorraad

    ''' <summary>SQL: lokalen en plaatsen beheren, de voorraadlijst lezen en de voorraad in beweging
    ''' brengen (mutaties, verplaatsingen en tellingen).</summary>
    Partial Public Class SqlVoorraadbeheer
        Implements Erp.Voorraad.IBeginvoorraad, Erp.Voorraad.IBibliotheekMatch, Erp.Voorraad.IVoorraadActies, Erp.Voorraad.IVoorraadbeheer

        ''' <summary>
        ''' Starts as an empty string, so it is not Nothing before a caller sets it.
        ''' </summary>
        Public Property GebruikerNaam As String = ""

        ''' <summary>
        ''' Assigned once in the constructor; ReadOnly prevents replacing it afterwards.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ' Lees-kern van de voorraadlijst: artikel, plaats, reservaties, minimum/maximum (per locatie of
        ' per artikel), leverancier, catalogus, groep en fabrikant.
        Private Const Kern As String = "
SELECT s.art_id AS ArtId, s.art_type AS ArtType, ISNULL(s.call_id, N'') AS Code, ISNULL(s.call_id2, N'') AS Code2, ISNULL(s.ref, N'') AS Ean,
       ISNULL(s.descr_l1, N'') AS Omschrijving, ISNULL(s.unit, N'') AS Eenheid, sl.location_id AS LocatieId, ISNULL(l.location, N'') AS Locatie,
       ISNULL(sl.[position], N'') AS Plaats, ISNULL(sl.qty_on_stock, 0) AS Aantal, ISNULL(r.q, 0) AS Gereserveerd, ISNULL(s.costprice, 0) AS Aankoopprijs,
       CASE WHEN sys.pl <> 0 THEN ISNULL(sc.minimum, 0) ELSE ISNULL(s.minimum, 0) END AS Minimum,
       CASE WHEN sys.pl <> 0 THEN ISNULL(sc.maximum, 0) ELSE ISNULL(s.maximum, 0) END AS Maximum,
       ISNULL(b.besteld, 0) AS Besteld, ISNULL(rel.name, N'') AS Leverancier, ISNULL(s.supp_ref, N'') AS RefLeverancier,
       ISNULL(CAST(c.descr_l1 AS nvarchar(200)), N'') AS Catalogus, ISNULL(CAST(g.descr_l1 AS nvarchar(200)), N'') AS Groep, ISNULL(v.vendor, N'') AS Fabrikant,
       h.laatste AS LaatsteBeweging, CAST(ISNULL(s.fl_active, 1) AS bit) AS Actief
FROM TALTENIX.stock AS s
INNER JOIN TALTENIX.stock_location AS sl ON sl.art_id = s.art_id AND sl.art_type = s.art_type
INNER JOIN TALTENIX.location AS l ON l.id = sl.location_id
LEFT JOIN TALTENIX.stock_loc AS sc ON sc.art_id = sl.art_id AND sc.art_type = sl.art_type AND sc.location_id = sl.location_id
LEFT JOIN (SELECT art_id, art_type, location_id, ISNULL([position], N'') AS pos, SUM(ISNULL(qty_reserved, 0)) AS q
           FROM TALTENIX.stock_reservation GROUP BY art_id, art_type, location_id, ISNULL([position], N'')) AS r ON r.art_id = sl.art_id AND r.art_type = sl.art_type AND r.location_id = sl.location_id AND r.pos = ISNULL(sl.[position], N'')
LEFT JOIN TALTENIX.[catalog] AS c ON c.id = s.catalog_id
LEFT JOIN TALTENIX.[group] AS g ON g.id = s.group_id
LEFT JOIN TALTENIX.vendor AS v ON v.id = s.vendor_id
LEFT JOIN TALTENIX.relation AS rel ON rel.id = s.supplier_id
CROSS JOIN (SELECT TOP (1) ISNULL(fl_stock_minmaxperlocation, 0) AS pl FROM TALTENIX.[system]) AS sys"

        ' Met de laatste voorraadbeweging per locatie en het nog te leveren bestelde aantal.
        Friend Const Basis As String = Kern & "
LEFT JOIN (SELECT art_id, art_type, location_id, MAX([date]) AS laatste
           FROM TALTENIX.stock_history GROUP BY art_id, art_type, location_id) AS h ON h.art_id = sl.art_id AND h.art_type = sl.art_type AND h.location_id = sl.location_id
LEFT JOIN (SELECT ol.art_id, ol.art_type,
                  SUM(CASE WHEN ISNULL(ol.project_id, N'') = N'' AND ISNULL(ol.customer_id, 0) = 0 THEN ISNULL(ol.quantity, 0) - ISNULL(ol.quantity_delivered, 0)
                           WHEN ISNULL(ol.quantity_surplus, 0) > 0 THEN ol.quantity_surplus ELSE 0 END) AS besteld
           FROM TALTENIX.[order] AS o INNER JOIN TALTENIX.order_line AS ol ON ol.invoice_id = o.id
           WHERE ISNULL(o.fl_active, 0) <> 0
             AND (ISNULL(ol.transfer_type, 0) = 0 OR ISNULL(ol.quantity, 0) <> ISNULL(ol.quantity_delivered, 0))
           GROUP BY ol.art_id, ol.art_type) AS b ON b.art_id = s.art_id AND b.art_type = s.art_type"

        ' Zonder laatste beweging en besteld aantal (beide leeg).
        Private Const Licht As String = Kern & "
OUTER APPLY (SELECT CAST(NULL AS datetime) AS laatste) AS h
OUTER APPLY (SELECT CAST(NULL AS float) AS besteld) AS b"

        ' De toestand van een voorraadrij:
        '   1 uitverkocht   : aantal <= 0
        '   2 onder minimum : minimum > 0 en aantal < minimum
        '   3 boven maximum : maximum > 0 en aantal > maximum
        '   4 sluimerend    : geen beweging of de laatste beweging is ouder dan 12 maanden
        '   0 anders
        Friend Const Toestand As String = "
CASE WHEN o.Aantal <= 0 THEN 1
     WHEN o.Minimum > 0 AND o.Aantal < o.Minimum THEN 2
     WHEN o.Maximum > 0 AND o.Aantal > o.Maximum THEN 3
     WHEN o.LaatsteBeweging IS NULL OR o.LaatsteBeweging < DATEADD(month, -12, CAST(GETDATE() AS date)) THEN 4
     ELSE 0 END"

        ' De bibliotheken (artikeltype en naam).
        Private Shared ReadOnly Bibliotheken() As (art_type As Integer, tabel As String) = {(1, "material"), (3, "equipment"), (5, "element")}

        ' Zet de gekozen matchvelden om in de kolommen van een artikel; enkel de toegelaten kolommen tellen.
        Private Shared Function Zet(v As Erp.Voorraad.Matchvelden, type As Integer, bib As HashSet(Of String)) As String
            ' Collects "column AS alias" pairs in the order the match flags are tested.
            Dim kol As New List(Of String)
            ' The alias, not the column, is checked against bib, so a field the target library
            ' table does not list is silently left out.
            Dim voeg = Sub(aliasNaam As String, kolomNaam As String)
                           If bib.Contains(aliasNaam) Then
                               ' Column and alias differ only for the order quantity below, where
                               ' unitpack is exposed as reorder_qty.
                               kol.Add($"{kolomNaam} AS {aliasNaam}")
                           End If
                       End Sub

            If v.Artikelnummer Then
                voeg("call_id", "call_id")
            End If
            If v.AlternatiefArtikelnummer Then
                voeg("call_id2", "call_id2")
            End If
            If v.Ean Then
                voeg("ref", "ref")
            End If

            ' Catalogus enkel bij type 1.
            If v.Catalogus AndAlso type = 1 Then
                voeg("catalog_id", "catalog_id")
            End If

            If v.Groep Then
                voeg("group_id", "group_id")
            End If

            ' Omschrijving: vier tekstregels (descr_l1 tot descr_l4).
            If v.Omschrijving Then
                ' All four description lines are offered; each still has to pass the bib check on
                ' its own.
                For Each oms In {"descr_l1", "descr_l2", "descr_l3", "descr_l4"}
                    voeg(oms, oms)
                Next
            End If

            If v.Eenheid Then
                voeg("unit", "unit")
            End If

            ' Prijzen: catalogusprijs en korting enkel bij type 1, inkoopprijs altijd.
            If v.Prijzen Then
                ' Example: with Prijzen set, type 3 and bib holding catalog_price and costprice,
                ' only "costprice" is added, because catalog_price and discount need type 1.
                If type = 1 Then
                    voeg("catalog_price", "catalog_price")
                End If
                voeg("costprice", "costprice")
                If type = 1 Then
                    voeg("discount", "discount")
                End If
            End If

            ' Fabrikant enkel bij type 1.
            If v.Fabrikant AndAlso type = 1 Then
                voeg("vendor_id", "vendor_id")
            End If

            If v.Leverancier Then
                voeg("supplier_id", "supplier_id")
            End If
            If v.Bestelhoeveelheid AndAlso type = 1 Then
                ' The reorder_qty alias is what bib must contain, while the value is read from the
                ' unitpack column.
                voeg("reorder_qty", "unitpack")
            End If

            ' Prefixes each pair with the s alias, e.g. "s.call_id AS call_id, s.ref AS ref"; when
            ' no flag matches, the result is an empty string.
            Return String.Join(", ", kol.Select(Function(d) $"s.{d}"))
        End Function

        ' De artikel-Id's van één type, zonder dubbels, in stukken van 900.
        Private Shared Function Filter(artikels As List(Of (ArtId As Integer, Type As Integer)) _
                                       , type As Integer) As List(Of List(Of Integer))
            ' Returns Nothing rather than an empty list, so callers have to tell "no input" apart
            ' from "no ids of this type".
            If artikels Is Nothing Then
                Return Nothing
            End If

            ' Keeps only the requested type; Distinct keeps the first occurrence of each id, so
            ' the original order is preserved.
            Dim artIds = artikels.
                Where(Function(a) a.Type = type).
                Select(Function(a) a.ArtId).
                Distinct().
                ToList()

            Dim stukken As New List(Of List(Of Integer))

            ' Example: 2000 ids give chunks of 900, 900 and 200; with no ids the loop does not run
            ' and an empty list is returned.
            For i As Integer = 0 To artIds.Count - 1 Step 900
                stukken.Add(artIds.Skip(i).Take(900).ToList())
            Next

            Return stukken

        End Function

        ''' <summary>
        ''' Een lokaal toevoegen of bijwerken.
        ''' </summary>
        Public Function LocatieBewaarAsync(l As Erp.Voorraad.Locatie, Optional ookPlaatsen As Boolean = False) As Task(Of (Id As Integer, Fout As String)) Implements Erp.Voorraad.IVoorraadbeheer.LocatieBewaarAsync

            ' A Nothing location yields an empty name and is refused below, so the later If(l Is
            ' Nothing, …) guards never see Nothing here.
            Dim naam = If(l?.Naam, "").Trim()

            If naam = "" Then
                ' Id 0 together with a message tells the caller nothing was saved.
                Return Task.FromResult((0, "Geef de locatie een naam."))
            End If

            Return MetIdAsync(
                Async Function(c, tx)
                    ' The full save (by id, with the flags, the one default and the places' flag) goes first;
                    ' the host's procedure then keeps its own data under the saved name.
                    Dim bewaard = Await New LocatieSaveContext With {.Location = l, .Text = naam, .Parent = Me, .OokPlaatsen = ookPlaatsen}.SaveAsync(c, tx)
                    ' When the first save reports a message, its result is returned as is and
                    ' ERP.LOCATIEBEWAREN is not called.
                    If bewaard.Melding <> "" Then Return bewaard
                    ' Dapper maps the procedure's single row to the (Id, Fout) tuple by column
                    ' position; QuerySingleAsync throws when the procedure returns no row or more
                    ' than one.
                    Return Await c.QuerySingleAsync(Of (Id As Integer, Fout As String))(
                        "ERP.LOCATIEBEWAREN" _
                      , New With {naam,
                            .hoofdkantoor = If(l Is Nothing, False, l.IsHoofdkantoor),
                            .telefoon = If(l Is Nothing OrElse l.Telefoon Is Nothing, DBNull.Value, CType(l.Telefoon, Object)),
                            .fax = If(l Is Nothing OrElse l.Fax Is Nothing, DBNull.Value, CType(l.Fax, Object)),
                            .email = If(l Is Nothing OrElse l.Email Is Nothing, DBNull.Value, CType(l.Email, Object)),
                            .terAfhaling = If(l Is Nothing, False, l.TerAfhaling),
                            ookPlaatsen} _
                      , commandType:=CommandType.StoredProcedure, transaction:=tx)
                End Function)
        End Function

        ''' <summary>
        ''' No local check: the id, even 0, goes straight to ERP.LOCATIEVERWIJDEREN, and the string
        ''' that procedure returns is the result.
        ''' </summary>
        Public Function LocatieVerwijderAsync(id As Integer) As Task(Of String) Implements Erp.Voorraad.IVoorraadbeheer.LocatieVerwijderAsync
            Return InTransactieAsync(
                Function(c, tx) c.QuerySingleAsync(Of String)(
                    "ERP.LOCATIEVERWIJDEREN", New With {.id = id},
                    commandType:=CommandType.StoredProcedure, transaction:=tx))
        End Function

        ' Plaatsen: een plaats toevoegen of verwijderen; de naam is hoogstens 40 tekens.
        Public Function PlaatsBewaarAsync(p As Erp.Voorraad.Plaats) As Task(Of (Id As Integer, Fout As String)) Implements Erp.Voorraad.IVoorraadbeheer.PlaatsBewaarAsync

            ' Trims first and then cuts to 40 characters, so a name with leading spaces keeps its
            ' full 40 visible characters.
            Dim naam = Left(If(p?.Naam, "").Trim(), 40)

            ' The name test must come first: a Nothing p gives an empty name and returns here,
            ' before p.LocatieId would be read.
            If naam = "" Then
                Return Task.FromResult((0, "Geef de plaats een naam."))
            ElseIf p.LocatieId = 0 Then
                Return Task.FromResult((0, "Selecteer eerst een locatie."))
            End If

            Return MetIdAsync(
                Function(c, tx)
                    ' The anonymous object's member names, LocatieId and naam, become the
                    ' procedure's parameter names.
                    Return c.QuerySingleAsync(Of (Id As Integer, Fout As String))(
                        "ERP.LOCATIEPLAATSBEWAREN", New With {p.LocatieId, naam} _
                      , commandType:=CommandType.StoredProcedure, transaction:=tx)
                End Function)
        End Function

        ''' <summary>
        ''' As with locations, the id is passed unchecked and the procedure's string is returned.
        ''' </summary>
        Public Function PlaatsVerwijderAsync(id As Integer) As Task(Of String) Implements Erp.Voorraad.IVoorraadbeheer.PlaatsVerwijderAsync
            Return InTransactieAsync(
                Function(c, tx) c.QuerySingleAsync(Of String)(
                    "ERP.LOCATIEPLAATSVERWIJDEREN", New With {.id = id},
                    commandType:=CommandType.StoredProcedure, transaction:=tx))
        End Function

        ' De plaats van een artikel in een locatie wijzigen; de nieuwe plaats is hoogstens 20 tekens.
        Public Function PlaatsWijzigenAsync(artId As Integer, artType As Integer, locatieId As Integer, vanPlaats As String, naarPlaats As String) As Task(Of String) Implements Erp.Voorraad.IVoorraadbeheer.PlaatsWijzigenAsync
            ' Only the target is trimmed and cut to 20 characters; the source is used as given,
            ' apart from Nothing becoming "".
            Dim vanP = If(vanPlaats, "")
            Dim naarP = Left(If(naarPlaats, "").Trim(), 20)

            ' Example: from "A1" to " A1 " trims to "A1", so the method returns "" without a
            ' database call; from " A1" to "A1" differs and goes on.
            If naarP = vanP Then
                Return Task.FromResult("")    ' niets te wijzigen
            End If

            ' The new place is sent under the parameter name naarPos, not naarPlaats.
            Return InTransactieAsync(
                Function(c, tx) c.QuerySingleAsync(Of String)(
                    "ERP.PLAATSWIJZIGEN" _
                  , New With {artId, artType, locatieId, .vanPlaats = vanP, .naarPos = naarP} _
                  , commandType:=CommandType.StoredProcedure, transaction:=tx))
        End Function

        ''' <summary>
        ''' Keeps the database wrapper supplied by the caller.
        ''' </summary>
        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ' Een voorraadbeweging boeken (positief = erbij, negatief = eraf).
        Public Function BewegingAsync(m As Erp.Voorraad.VoorraadMutatie) As Task(Of String) Implements Erp.Voorraad.IVoorraadbeheer.BewegingAsync
            ' OrElse stops at a Nothing mutation, so m.ArtId is never read on Nothing; the checks
            ' run in order and report only the first problem.
            If m Is Nothing OrElse m.ArtId = 0 Then
                Return Task.FromResult("Kies eerst een artikel.")
            ElseIf m.LocatieId = 0 Then
                Return Task.FromResult("Kies een locatie.")
            ElseIf m.Aantal = 0 Then
                Return Task.FromResult("Geef een aantal (positief = erbij, negatief = eraf).")
            Else
                Return InTransactieAsync(
                    Async Function(c, tx)
                        ' ExecuteAsync ignores any rows the procedure returns; a signed Aantal
                        ' carries the direction, and Plaats Nothing is sent as "".
                        Await c.ExecuteAsync(
                            "ERP.STOCKMUTEREN",
                            New With {.artId = m.ArtId, .artType = m.ArtType, .locatieId = m.LocatieId, .plaats = If(m.Plaats, ""),
                                      .aantal = m.Aantal, .mut = m.Mut, .opmerking = m.Opmerking},
                            commandType:=CommandType.StoredProcedure, transaction:=tx)
                        ' An empty string signals success to the caller.
                        Return ""
                    End Function)
            End If
        End Function

        ' Voorraad van een plaats naar een andere plaats verplaatsen.
        Public Function VerplaatsAsync(artId As Integer, artType As Integer, vanLocatie As Integer, vanPlaats As String _
                                        , naarLocatie As Integer, naarPlaats As String, aantal As Double, document As String
                                        ) As Task(Of String) Implements Erp.Voorraad.IVoorraadbeheer.VerplaatsAsync
            ' Quantity is checked before the target, so a call failing both reports only the
            ' quantity.
            If aantal <= 0.0 Then
                Return Task.FromResult("Geef het aantal dat verplaatst wordt (groter dan 0).")
            ElseIf naarLocatie = 0 Then
                Return Task.FromResult("Kies waar het naartoe gaat.")
            ElseIf vanLocatie = naarLocatie AndAlso (If(vanPlaats, "").Trim() = If(naarPlaats, "").Trim()) Then
                Return Task.FromResult("Van en naar zijn dezelfde plaats.")
            Else
                Return InTransactieAsync(
                    Async Function(c, tx)
                        ' Both ends and the document go to one procedure call, with Nothing
                        ' strings sent as "".
                        Await c.ExecuteAsync(
                            "ERP.STOCKVERPLAATSEN",
                            New With {.artId = artId, .artType = artType,
                                      .vanLocatieId = vanLocatie, .vanPlaats = If(vanPlaats, ""),
                                      .naarLocatieId = naarLocatie, .naarPlaats = If(naarPlaats, ""),
                                      .aantal = aantal, .document = If(document, "")},
                            commandType:=CommandType.StoredProcedure, transaction:=tx)
                        Return ""
                    End Function)
            End If
        End Function

        ' Tellingen (inventarisatie) boeken.
        Public Function TellingenAsync(tellingen As IEnumerable(Of Erp.Voorraad.VoorraadTelling)) As Task(Of String) Implements Erp.Voorraad.IVoorraadbeheer.TellingenAsync
            ' Materialises once, so Count and the later Select do not enumerate the caller's
            ' sequence twice; Nothing counts as no counts.
            Dim t As List(Of Erp.Voorraad.VoorraadTelling) = If(tellingen, Enumerable.Empty(Of Erp.Voorraad.VoorraadTelling)()).ToList()
            If t.Count = 0 Then
                Return Task.FromResult("Er zijn geen tellingen.")
            Else
                Return InTransactieAsync(
                    Async Function(c, tx)
                        ' Given a sequence of parameter objects, Dapper runs ERP.STOCKTELLING once
                        ' per count, all on the same connection and transaction.
                        Await c.ExecuteAsync(
                            "ERP.STOCKTELLING",
                            t.Select(Function(a) New With {.artId = a.ArtId, .artType = a.ArtType,
                                                           .locatieId = a.LocatieId, .plaats = If(a.Plaats, ""),
                                                           .geteld = a.Geteld, .geboekt = a.Geboekt,
                                                           .opmerking = a.Opmerking}),
                            commandType:=CommandType.StoredProcedure, transaction:=tx)
                        ' Returns "" only after every count has been passed to the procedure.
                        Return ""
                    End Function)
            End If
        End Function

        ''' <summary>
        ''' A private row shape; its string members start as empty strings instead of Nothing.
        ''' </summary>
        Private Class CodeTreffer
            Public Property Code As String = ""
            Public Property Prio As Integer
            Public Property Id As Integer
            Public Property Omschrijving As String = ""
            Public Property Eenheid As String = ""
            Public Property InVoorraad As Boolean
            Public Property Stam As Boolean
        End Class

        ''' <summary>
        ''' A private row shape with an article key (ArtId, ArtType), texts that start empty and
        ''' four numeric amounts.
        ''' </summary>
        Private Class GewogenRij
            Public Property ArtId As Integer
            Public Property ArtType As Integer
            Public Property Code As String = ""
            Public Property Omschrijving As String = ""
            Public Property Oud As Double
            Public Property Voorraad As Double
            Public Property Ingekocht As Double
            Public Property InkoopWaarde As Double
        End Class

    End Class

End Namespace
