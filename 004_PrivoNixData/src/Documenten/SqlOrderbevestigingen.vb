' Provides SQL Server data access for order confirmations or, when built with the
' werkvoorbereiding flag, job preparations. The same class serves both by switching the flag
' column (Vlag), the display name and DocType on the read-only _wv. WaarSql produces the WHERE
' text for list queries on alias o. InsertKopAsync writes a header row inside the caller's
' transaction. LijnenUitOfferte turns quotation items into document lines, and ProjectEnDossierSql
' builds the statement that copies project and dossier from that quotation onto the target
' document. The catalogue in the Weergavebron region and FilterVelden describe list columns and
' filters, and both use the same state expression.
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Lijsten
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Data.Relaties

Namespace Documenten

    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, IWeergavebron

        ''' <summary>
        ''' Read only by Wie, through its Gebruiker, in the code shown here.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Property GebruikerNaam As String = ""

        Private Const GeldigDagen As Integer = 30

        ' Filtervelden: de toestand wordt afgeleid uit de vlaggen van de bevestiging en uit haar orderlijnen.
        Private Shared ReadOnly FilterVelden As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Toestand", "CASE WHEN ISNULL(o.fl_cancelled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(o.fl_finished, 0) <> 0 THEN N'Afgewerkt' WHEN EXISTS (SELECT 1 FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = o.id AND ISNULL(l.transfer_type, 0) <> 0) THEN N'Deels geleverd' ELSE N'Open' END IN {p}"},
            {"Status", "ISNULL(c.descr_l1, N'') IN {p}"},
            {"Klant", "ISNULL(o.name, N'') IN {p}"},
            {"Project", "ISNULL(o.project_id, N'') IN {p}"},
            {"Dossier", "ISNULL(o.dossier_id, N'') IN {p}"}
        }

        ' ——— Toestandswaarden ———
        ' Toestand: geannuleerd, afgewerkt, deels geleverd (een orderlijn met transfer_type <> 0) of open.
        Private Const ToestandSql As String = "CASE WHEN ISNULL(o.fl_cancelled, 0) <> 0 THEN N'Geannuleerd' WHEN ISNULL(o.fl_finished, 0) <> 0 THEN N'Afgewerkt' WHEN EXISTS (SELECT 1 FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = o.id AND ISNULL(l.transfer_type, 0) <> 0) THEN N'Deels geleverd' ELSE N'Open' END"
        ' Reeds besteld per orderlijn: bij transfer_type 7 zonder afroephoeveelheid telt het volledige aantal.
        Private Const AlBesteldSql As String = "CASE WHEN ISNULL(l.transfer_type, 0) = 7 AND ISNULL(l.qty_ordered_on_call, 0) = 0 THEN ISNULL(l.quantity, 0) ELSE ISNULL(l.qty_ordered_on_call, 0) END"

        ''' <summary>
        ''' The werkvoorbereiding choice is fixed for the lifetime of the instance, because _wv is
        ''' ReadOnly, so Vlag, Soortnaam and DocType never change after construction.
        ''' </summary>
        Public Sub New(db As TaltenixDatabase, Optional werkvoorbereiding As Boolean = False)
            Me._db = db
            Me._wv = werkvoorbereiding
        End Sub

#Region "Orderbevestigingen"

        ' ——— Vlag-/soortparameters ———
        ' fl_order markeert de orderbevestiging, fl_jobpreparation de werkvoorbereiding.
        Private ReadOnly _wv As Boolean
        ''' <summary>
        ''' Interpolated straight into SQL text by WaarSql rather than passed as a parameter; it can
        ''' only be one of these two fixed column names.
        ''' </summary>
        Private ReadOnly Property Vlag As String
            Get
                Return If(Me._wv, "fl_jobpreparation", "fl_order")
            End Get
        End Property
        ''' <summary>
        ''' Same switch as Vlag, giving the readable kind name for the current instance.
        ''' </summary>
        Private ReadOnly Property Soortnaam As String
            Get
                Return If(Me._wv, "werkvoorbereiding", "orderbevestiging")
            End Get
        End Property
        ''' <summary>
        ''' Recomputed on every read by passing the database's current user and the value 15 to
        ''' RelatieHulp.Kort.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Return RelatieHulp.Kort(_db.Gebruiker, 15)
            End Get
        End Property

        ' ——— WaarSql ———
        Private Function WaarSql() As String
            ' An empty @tekst disables the text search. Otherwise the number matches as a prefix,
            ' name and both references match as a substring, and project and dossier must match
            ' exactly. @filter 0 keeps open rows, 1 keeps finished or cancelled rows, and 2 keeps
            ' everything. @filter 3 keeps open rows whose delivery date is before today but within
            ' the last six months: a row due five months ago passes, one due seven months ago does
            ' not. Any other value matches nothing.
            Return $"
WHERE ISNULL(o.{Vlag}, 0) <> 0
  AND (@tekst = N'' OR o.id LIKE @tekst + N'%' OR o.name LIKE N'%' + @tekst + N'%' OR o.ref_cust LIKE N'%' + @tekst + N'%' OR o.ref LIKE N'%' + @tekst + N'%'
       OR o.project_id = @tekst OR o.dossier_id = @tekst)
  AND (@filter = 2 OR (@filter = 0 AND ISNULL(o.fl_finished, 0) = 0 AND ISNULL(o.fl_cancelled, 0) = 0)
       OR (@filter = 1 AND (ISNULL(o.fl_finished, 0) <> 0 OR ISNULL(o.fl_cancelled, 0) <> 0))
       OR (@filter = 3 AND ISNULL(o.fl_finished, 0) = 0 AND ISNULL(o.fl_cancelled, 0) = 0
           AND CAST(o.delivery_date AS date) < CAST(GETDATE() AS date) AND CAST(o.delivery_date AS date) >= DATEADD(month, -6, CAST(GETDATE() AS date))))"
        End Function

        ' ——— Enkelvoudig: INSERT order_customer ———
        Private Shared Function InsertKopAsync(conn As SqlConnection, tx As SqlTransaction, p As DynamicParameters) As Task(Of Integer)
            ' Runs on the caller's connection and transaction, so the header commits or rolls back
            ' together with whatever else that transaction writes; returns the affected row count.
            ' Most flags and the addition/price fields are fixed constants. @isOrder and @isWv
            ' decide which kind the row becomes. Both timestamps come from the server clock, and
            ' both user columns get @gebruiker.
            Return conn.ExecuteAsync("
INSERT INTO TALTENIX.order_customer (
    id, [date], delivery_date, date_expiration, relation_id, relation_ref, name, title, street, zipcode, city, country, currency, vat, tel, fax,
    vat_type, vat_code, language, payment_term, payment_discount, customer_discount, delay, fl_show_payment_discount,
    project_id, project_name, project_address, project_address_seq_nr, dossier_id, ref, ref_cust,
    contact_name, contact_email, contact_mobile, title_contact, order_contact, remark1, remark2, state,
    fl_statistics, fl_sent, fl_paid, total_paid, fl_finished, fl_transfered, fl_active, fl_cancelled, fl_order, fl_jobpreparation, fl_backorder, fl_on_call_system,
    resource_1, resource_2, param1, param2, param3, advance, book_remark, transfer_id,
    addition_cp, addition_sp, addition_group, addition_factor_material, addition_factor_labor, addition_factor_equipment,
    addition_factor_subcontract, price_type, reduction_group, total_price, total_price_vat_excl, ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @nummer, @datum, @lever, @geldig, @relatie, @relref, @name, @title, @street, @zipcode, @city, @country, @currency, @vat, @tel, @fax,
    @vat_type, @vat_code, @language, @payment_term, @payment_discount, @korting, 0, 0,
    @project, @projectnaam, @adres, @seqnr, @dossier, @ref, @ref_cust,
    @contact, @email, N'', N'', N'', @remark1, @remark2, @state,
    1, 0, 0, 0, @fl_finished, 0, 1, 0, @isOrder, @isWv, 0, 0,
    @resource_1, @resource_2, N'', N'', N'', 0, N'', N'',
    0, 0, 0, 0, 0, 0,
    0, @price_type, 0, 0, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker)", p, tx)
        End Function
        ' ——— Doorboeken offerte ———
        ' Hulpen voor het aanmaken van een orderbevestiging vanuit een offerte.
        Private Class KopRij
            Inherits Orderbevestiging
            ''' <summary>
            ''' Extra field on top of Orderbevestiging for reading header rows that include a
            ''' country code.
            ''' </summary>
            Public Property Landcode As String = ""
        End Class

        ''' <summary>
        ''' Quotation header; Id and Omschrijving feed the first line produced by LijnenUitOfferte,
        ''' and Omschrijving is the fallback name for untitled groups.
        ''' </summary>
        Private Class OfferteKop
            Public Property Id As String = ""
            Public Property Omschrijving As String = ""
            Public Property RelatieId As Integer
            Public Property Naam As String = ""
            Public Property ProjectId As String = ""
            Public Property DossierId As String = ""
            Public Property ReferentieKlant As String = ""
            Public Property Contact As String = ""
            Public Property ContactEmail As String = ""
            Public Property Werfadres As Integer
            Public Property WerfadresVolgnr As Integer
            Public Property Klantkorting As Double
            Public Property Bezet As String = ""
        End Class

        Partial Private Class OfferteItem
            ''' <summary>
            ''' Titel holds the row kind: "T" starts a title group, "P" is a post, and "S" rows get
            ''' their position prefixed when shown as free text.
            ''' </summary>
            Public Property SeqNr As Integer
            Public Property Titel As String = ""
            Public Property Positie As String = ""
            Public Property ArtType As Integer
            Public Property ArtId As Integer
            Public Property Code As String = ""
            Public Property Omschrijving As String = ""
            Public Property Aantal As Double
            Public Property Eenheid As String = ""
            Public Property Eenheidsprijs As Double
            Public Property Totaal As Double
            Public Property Kost As Double
            Public Property BtwCode As Integer
            Public Property Goedgekeurd As Boolean
            Public Property IsVariant As Boolean
            Public Property Doorgeboekt As Integer
            Public Property DoorgeboektNaar As String = ""
            Public Property CompositionId As Integer
        End Class

        ''' <summary>
        ''' Only "P" rows count as posts; every other row is a title or descriptive text.
        ''' </summary>
        Private Shared Function IsPost(i As OfferteItem) As Boolean
            Return i.Titel = "P"
        End Function

        ''' <summary>
        ''' An approved, non-variant post goes along unless Doorgeboekt is exactly 1, so a post with
        ''' Doorgeboekt 0 or 2 is still included.
        ''' </summary>
        Private Shared Function GaatMee(i As OfferteItem) As Boolean
            Return IsPost(i) AndAlso i.Goedgekeurd AndAlso Not i.IsVariant AndAlso i.Doorgeboekt <> 1
        End Function

        ''' <summary>
        ''' Returns the object produced by MemberwiseCloneVoorKopie with its Doorgeboekt set to the
        ''' given value.
        ''' </summary>
        Private Shared Function Kopie(i As OfferteItem, doorgeboekt As Integer) As OfferteItem
            Dim gekopieerd = DirectCast(i.MemberwiseCloneVoorKopie(), OfferteItem)
            gekopieerd.Doorgeboekt = doorgeboekt
            Return gekopieerd
        End Function

        ' Documentlijnen uit een offerte, na een kopregel met het offertenummer en de omschrijving.
        ' Per titel wordt elke titelgroep samengevat in één lijn; anders wordt elke goedgekeurde post een lijn
        ' en volgen beschrijvingen als vrije tekst. Varianten, niet-goedgekeurde en doorgeboekte posten gaan niet mee.
        ' Het aantal van een titel vermenigvuldigt de posten eronder. [posities] krijgt de positie van elke lijn.
        Private Shared Function LijnenUitOfferte(kop As OfferteKop, items As List(Of OfferteItem), perTitel As Boolean, posities As Dictionary(Of DocumentLijn, String), Optional artikelnr As Boolean = True) As List(Of DocumentLijn)
            ' The header line is always added first, so the result is never empty, even with no
            ' items.
            Dim lijnen As New List(Of DocumentLijn) From {New DocumentLijn With {.Omschrijving = $"OFF {kop.Id} / {kop.Omschrijving}"}}
            ' Title multiplier; starting at 1 means posts that appear before any title count once.
            Dim groep = 1.0
            If perTitel Then
                ' Per titel: de posten van een titelgroep worden samen één lijn.
                Dim naam As String = kop.Omschrijving
                ' Running sums for the current title group; einde resets them at each new title
                ' and at the end.
                Dim totaal As Double = 0
                Dim bron As Double = 0
                Dim btw As Integer = 0
                Dim houdtPost As Boolean = False
                ' Closes the current group: a line is added only if at least one included post fed
                ' it, so empty groups vanish. The group total goes into Eenheidsprijs with Aantal
                ' 0.
                Dim einde As Action = Sub()
                                               ' ——— Afsluiten ———
                                               If houdtPost Then lijnen.Add(New DocumentLijn With {.ArtikelId = 0, .ArtikelType = 0, .Omschrijving = naam, .Aantal = 0, .Eenheidsprijs = totaal, .Kostprijs = bron, .BtwCode = btw})
                                               totaal = 0 : bron = 0 : btw = 0 : houdtPost = False
                                           End Sub
                For Each i In items
                    If i.Titel = "T" Then
                        einde()
                        ' A title with a blank description falls back to the quotation
                        ' description.
                        naam = If(i.Omschrijving.Trim() <> "", i.Omschrijving.Trim(), kop.Omschrijving)
                        ' A title quantity of 0 is treated as 1, so its posts are not zeroed out.
                        groep = If(i.Aantal = 0, 1.0, i.Aantal)
                    ElseIf GaatMee(i) Then
                        ' Example: under a title with quantity 3, posts totalling 100 and 50 give
                        ' a group price of 3×100 + 3×50 = 450; cost is scaled the same way.
                        totaal += i.Totaal * groep
                        bron += i.Kost * groep
                        houdtPost = True
                        ' The group takes the VAT code of the first included post whose code is
                        ' non-zero.
                        If btw = 0 Then btw = i.BtwCode
                    End If
                Next
                ' Flushes the last group, which no following title would close.
                einde()
                Return lijnen
            End If
            ' Per post: elke post die meegaat wordt een lijn; beschrijvingen worden vrije tekstlijnen.
            For Each i In items
                ' In per-post mode a title only sets the multiplier here. A title with a
                ' description also falls through below and becomes a free-text line.
                If i.Titel = "T" Then groep = If(i.Aantal = 0, 1.0, i.Aantal)
                ' Posts that do not pass GaatMee are dropped entirely; they never become text
                ' lines.
                If IsPost(i) Then
                    If GaatMee(i) Then
                        ' Example: a post quantity of 4 under a title quantity of 3 yields 12 on
                        ' the line.
                        Dim aantal = i.Aantal * groep
                        ' ArtikelType is forced to 0 when there is no article id. The code shown
                        ' is the article code or the trimmed position, depending on artikelnr.
                        ' Kostprijs is the cost per unit of the item's own quantity: Kost 80 over
                        ' Aantal 4 gives 20, and a zero quantity gives 0 instead of dividing by
                        ' zero.
                        Dim lijn As New DocumentLijn With {.ArtikelId = i.ArtId, .ArtikelType = If(i.ArtId = 0, 0, i.ArtType), .Artikelcode = If(artikelnr, i.Code, i.Positie.Trim()),
                                                           .Omschrijving = i.Omschrijving, .Aantal = aantal, .Eenheid = i.Eenheid, .Eenheidsprijs = i.Eenheidsprijs,
                                                           .Kostprijs = If(i.Aantal <> 0, i.Kost / i.Aantal, 0.0), .BtwCode = i.BtwCode}
                        lijnen.Add(lijn)
                        ' Records the raw, untrimmed position for each emitted line so the caller
                        ' can relate lines back to quotation positions.
                        posities(lijn) = i.Positie
                    End If
                ElseIf i.Omschrijving.Trim() <> "" Then
                    ' Non-post rows with a non-blank description become text-only lines; an "S"
                    ' row with position "1.2" and text "Ramen" becomes "1.2 Ramen".
                    Dim vrijetekst As New DocumentLijn With {.Omschrijving = If(i.Titel = "S" AndAlso i.Positie <> "", i.Positie.Trim() & " ", "") & i.Omschrijving.Trim()}
                    lijnen.Add(vrijetekst)
                    posities(vrijetekst) = i.Positie
                End If
            Next
            Return lijnen
        End Function

        Private Shared Function ProjectEnDossierSql(doel As Integer) As String
            Dim slotkoppeling = ""
            Select Case doel
                Case 3 : slotkoppeling = "UPDATE f SET project_id = NULLIF(LTRIM(RTRIM(ISNULL(e.project_id, N''))), N''), dossier_id = NULLIF(LTRIM(RTRIM(ISNULL(e.dossier_id, N''))), N'')
FROM TALTENIX.invoice AS f JOIN TALTENIX.estimate AS e ON e.id = @offerteId WHERE f.id = @nummer AND f.type = 1"
                Case 2 : slotkoppeling = "UPDATE d SET project_id = NULLIF(LTRIM(RTRIM(ISNULL(e.project_id, N''))), N''), dossier_id = NULLIF(LTRIM(RTRIM(ISNULL(e.dossier_id, N''))), N'')
FROM TALTENIX.delivery AS d JOIN TALTENIX.estimate AS e ON e.id = @offerteId WHERE d.id = @nummer"
                Case 8 : slotkoppeling = "UPDATE s SET project_id = NULLIF(LTRIM(RTRIM(ISNULL(e.project_id, N''))), N''), dossier_id = NULLIF(LTRIM(RTRIM(ISNULL(e.dossier_id, N''))), N'')
FROM TALTENIX.sales_estimate AS s JOIN TALTENIX.estimate AS e ON e.id = @offerteId WHERE s.id = @nummer"
                Case 9 : slotkoppeling = "UPDATE w SET project_id = NULLIF(LTRIM(RTRIM(ISNULL(e.project_id, N''))), N''), dossier_id = NULLIF(LTRIM(RTRIM(ISNULL(e.dossier_id, N''))), N''), estimate_id = e.id
FROM TALTENIX.workdoc AS w JOIN TALTENIX.estimate AS e ON e.id = @offerteId WHERE w.id = @nummer"
            End Select
            Return slotkoppeling
        End Function

        Private ReadOnly Property DocType As Integer
            Get
                ' Follows the same _wv switch as Vlag: 7 for job preparation, otherwise 3.
                Return If(Me._wv, 7, 3)
            End Get
        End Property


#End Region

#Region "Weergavebron"

        ' ——— Catalogus van alle kolommen ———
        Private Function WeergaveCatalogus() As List(Of WeergaveSql)
            ' Each entry pairs a key and caption with a display kind and the SQL expression that
            ' produces it. Expressions refer to alias o and, for Status, alias c, so any query
            ' built from them must use those aliases. The Toestand column reuses ToestandSql.
            Return New List(Of WeergaveSql) From {
                New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "o.id", True, 110, "", False, False),
                New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(o.[date] AS date)", True, 100, "", False, False),
                New WeergaveSql("Leverdatum", "Leverdatum", WeergaveSoort.Datum, "CAST(o.delivery_date AS date)", True, 100, "", False, False),
                New WeergaveSql("Klant", "Klant", WeergaveSoort.Tekst, "ISNULL(o.name, N'')", True, 200, "", False, False),
                New WeergaveSql("Klantnummer", "Klantnummer", WeergaveSoort.Tekst, "ISNULL(o.relation_ref, N'')", False, 120, "", False, False),
                New WeergaveSql("Gemeente", "Gemeente", WeergaveSoort.Tekst, "ISNULL(o.city, N'')", False, 120, "", False, False),
                New WeergaveSql("RefKlant", "Referentie klant", WeergaveSoort.Tekst, "ISNULL(o.ref_cust, N'')", True, 150, "", False, False),
                New WeergaveSql("Ref", "Referentie", WeergaveSoort.Tekst, "ISNULL(o.ref, N'')", False, 120, "", False, False),
                New WeergaveSql("Project", "Project", WeergaveSoort.Tekst, "ISNULL(o.project_id, N'')", True, 100, "", False, False),
                New WeergaveSql("Projectnaam", "Projectnaam", WeergaveSoort.Tekst, "ISNULL(o.project_name, N'')", False, 180, "", False, False),
                New WeergaveSql("Dossier", "Dossier", WeergaveSoort.Tekst, "ISNULL(o.dossier_id, N'')", False, 100, "", False, False),
                New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(c.descr_l1, N'')", True, 120, "", False, False),
                New WeergaveSql("Toestand", "Toestand", WeergaveSoort.Tekst, ToestandSql, True, 115, "", False, False),
                New WeergaveSql("Excl", "Excl. btw", WeergaveSoort.Valuta, "ISNULL(o.total_price_vat_excl, 0)", True, 110, "", False, False),
                New WeergaveSql("Incl", "Incl. btw", WeergaveSoort.Valuta, "ISNULL(o.total_price, 0)", False, 110, "", False, False),
                New WeergaveSql("Afgewerkt", "Afgewerkt", WeergaveSoort.Vlag, "CAST(ISNULL(o.fl_finished, 0) AS bit)", False, 90, "", False, False),
                New WeergaveSql("Geannuleerd", "Geannuleerd", WeergaveSoort.Vlag, "CAST(ISNULL(o.fl_cancelled, 0) AS bit)", False, 100, "", False, False),
                New WeergaveSql("Verstuurd", "Verstuurd", WeergaveSoort.Vlag, "CAST(ISNULL(o.fl_sent, 0) AS bit)", False, 90, "", False, False),
                New WeergaveSql("Contact", "Contactpersoon", WeergaveSoort.Tekst, "ISNULL(o.contact_name, N'')", False, 150, "", False, False),
                New WeergaveSql("Email", "E-mail", WeergaveSoort.Tekst, "ISNULL(o.contact_email, N'')", False, 180, "", False, False),
                New WeergaveSql("Opgemaakt", "Opgemaakt door", WeergaveSoort.Tekst, "ISNULL(o.resource_1, N'')", False, 140, "", False, False),
                New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Datumtijd, "o.ts_crea", False, 140, "", False, False),
                New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Datumtijd, "o.ts_modif", False, 140, "", False, False)
            }
        End Function

        Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
            ' Rebuilds the catalogue on every call and keeps only each entry's Kolom, so column
            ' order matches the catalogue order.
            Return WeergaveCatalogus().Select(Function(r) r.Kolom).ToList()
        End Function

#End Region

    End Class

End Namespace
