Imports PrivoNix.Aankoop

Namespace Aankoop
    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, PrivoNix.Lijsten.IWeergavebron

        ''' <summary>
        ''' Each entry pairs a column key, a Dutch heading and a display kind with the SQL
        ''' expression that fills it, so a list column is added or removed here in one place. The
        ''' Soort expression shows type 2 as Creditnota and every other value, NULL included, as
        ''' Factuur, the same split NieuweIngaveAsync makes. Mededeling treats an empty ogm like
        ''' NULL and falls back to payment_ref, then to an empty string. Goedgekeurd door joins only
        ''' the first two approver names, so "An" and "Jo" give "An, Jo".
        ''' </summary>
        Private Function WeergaveCatalogus() As List(Of Lijsten.WeergaveSql)
            ' The SQL expressions assume the overview query aliases the invoice table as p and
            ' joins a table as c67. Renaming either alias breaks these columns.
            Return New List(Of Lijsten.WeergaveSql) From {
                New Lijsten.WeergaveSql("Journaal", "Ons nummer", PrivoNix.Lijsten.WeergaveSoort.Tekst, "p.acc_journal", True, 100, "Nummer in het aankoopdagboek", False, False),
                New Lijsten.WeergaveSql("Soort", "Soort", PrivoNix.Lijsten.WeergaveSoort.Tekst, "CASE WHEN p.type = 2 THEN N'Creditnota' ELSE N'Factuur' END", True, 100, "", False, False),
                New Lijsten.WeergaveSql("Datum", "Factuurdatum", PrivoNix.Lijsten.WeergaveSoort.Datum, "CAST(p.invoice_date AS date)", True, 110, "", False, False),
                New Lijsten.WeergaveSql("Leverancier", "Leverancier", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.supplier_name, N'')", True, 200, "", False, False),
                New Lijsten.WeergaveSql("FactuurLev", "Factuurnr. leverancier", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.invoice_id, N'')", True, 150, "", False, False),
                New Lijsten.WeergaveSql("Vervaldag", "Vervaldag", PrivoNix.Lijsten.WeergaveSoort.Datum, "CAST(p.date_expiration AS date)", True, 100, "", False, False),
                New Lijsten.WeergaveSql("Excl", "Excl. btw", PrivoNix.Lijsten.WeergaveSoort.Bedrag, "ISNULL(p.total_price_excl, 0)", True, 110, "", False, False),
                New Lijsten.WeergaveSql("Btw", "Btw", PrivoNix.Lijsten.WeergaveSoort.Bedrag, "ISNULL(p.vat_amount, 0)", False, 100, "", False, False),
                New Lijsten.WeergaveSql("Incl", "Incl. btw", PrivoNix.Lijsten.WeergaveSoort.Bedrag, "ISNULL(p.total_price_incl, 0)", True, 110, "", False, False),
                New Lijsten.WeergaveSql("Betaald", "Betaald", PrivoNix.Lijsten.WeergaveSoort.JaNee, "CAST(ISNULL(p.fl_paid, 0) AS bit)", True, 90, "", False, False),
                New Lijsten.WeergaveSql("Status", "Status", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(c67.descr_l1, N'')", False, 120, "", False, False),
                New Lijsten.WeergaveSql("Project", "Project", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.project_id, N'')", False, 100, "", False, False),
                New Lijsten.WeergaveSql("Projectnaam", "Projectnaam", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.project_name, N'')", False, 180, "", False, False),
                New Lijsten.WeergaveSql("Werkbon", "Werkbon", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.workdoc_id, N'')", False, 110, "", False, False),
                New Lijsten.WeergaveSql("Ref", "Referentie", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.ref, N'')", False, 120, "", False, False),
                New Lijsten.WeergaveSql("Ogm", "Mededeling", PrivoNix.Lijsten.WeergaveSoort.Tekst, "COALESCE(NULLIF(p.ogm, N''), p.payment_ref, N'')", False, 160, "", False, False),
                New Lijsten.WeergaveSql("Goedgekeurd1", "Goedgekeurd door", PrivoNix.Lijsten.WeergaveSoort.Tekst, "LTRIM(ISNULL(p.approve_name1, N'') + CASE WHEN ISNULL(p.approve_name2, N'') <> N'' THEN N', ' + p.approve_name2 ELSE N'' END)", False, 160, "", False, False),
                New Lijsten.WeergaveSql("Geboekt", "Geboekt", PrivoNix.Lijsten.WeergaveSoort.JaNee, "CAST(ISNULL(p.fl_transfered_accountancy, 0) AS bit)", False, 90, "Doorgeboekt naar de boekhouding", False, False),
                New Lijsten.WeergaveSql("Btwnummer", "Btw-nummer", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.supplier_vat, N'')", False, 130, "", False, False),
                New Lijsten.WeergaveSql("Gemeente", "Gemeente leverancier", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.supplier_city, N'')", False, 140, "", False, False),
                New Lijsten.WeergaveSql("Boekdatum", "Boekdatum", PrivoNix.Lijsten.WeergaveSoort.Datum, "CAST(p.invoice_book_date AS date)", False, 100, "", False, False),
                New Lijsten.WeergaveSql("Opmerking", "Opmerking", PrivoNix.Lijsten.WeergaveSoort.Tekst, "ISNULL(p.remark, N'')", False, 200, "", False, False),
                New Lijsten.WeergaveSql("GemaaktOp", "Gemaakt op", PrivoNix.Lijsten.WeergaveSoort.DatumTijd, "p.ts_crea", False, 140, "", False, False),
                New Lijsten.WeergaveSql("GewijzigdOp", "Gewijzigd op", PrivoNix.Lijsten.WeergaveSoort.DatumTijd, "p.ts_modif", False, 140, "", False, False)
            }
        End Function

        ''' <summary>
        ''' Only the Kolom of each catalogue entry leaves the class; the SQL expressions stay behind
        ''' in WeergaveCatalogus.
        ''' </summary>
        Public Function WeergaveKolommen() As List(Of PrivoNix.Lijsten.WeergaveKolom) Implements PrivoNix.Lijsten.IWeergavebron.WeergaveKolommen
            ' The columns are rebuilt from the catalogue on every call, so their order follows the
            ' catalogue list.
            Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList
        End Function

        ''' <summary>
        ''' Dapper fills this row from the header query in HaalAsync by matching property names to
        ''' the column aliases there. Renaming a property or an alias on only one side leaves that
        ''' value at its default.
        ''' </summary>
        Private Class KopRij
            Public Property LeverancierNummer As String = ""

            ''' <summary>
            ''' This is nullable because invoice_book_date is cast to date without ISNULL, unlike
            ''' every other header column, so a NULL booking date arrives as Nothing.
            ''' </summary>
            Public Property Boekdatum As Date?

            Public Property Btw As Double

            Public Property Ogm As String = ""

            Public Property Referentie As String = ""

            Public Property Opmerking As String = ""


            ''' <summary>
            ''' There are three approval slots, each holding a name, an approved flag and a remark.
            ''' GoedBoekhouding and NaarBoekhouding below carry the accounting approval and posting
            ''' state.
            ''' </summary>
            Public Property Naam1 As String = ""
            ''' <summary>
            ''' The query casts ISNULL(approveN, 0) to bit, so an approval that was never recorded
            ''' reads as False here.
            ''' </summary>
            Public Property Goed1 As Boolean
            Public Property Opm1 As String = ""

            Public Property Naam2 As String = ""
            Public Property Goed2 As Boolean
            Public Property Opm2 As String = ""

            Public Property Naam3 As String = ""
            Public Property Goed3 As Boolean
            Public Property Opm3 As String = ""

            ''' <summary>
            ''' HaalAsync copies both flags straight onto the invoice after it has added the three
            ''' approval steps.
            ''' </summary>
            Public Property GoedBoekhouding As Boolean
            Public Property NaarBoekhouding As Boolean
        End Class

        ''' <summary>
        ''' Holds one booking line with separate debit and credit amounts, plus the project, stage
        ''' and cost type it is booked on.
        ''' </summary>
        Private Class LijnRij
            Public Property Omschrijving As String = ""
            Public Property Debet As Double
            Public Property Credit As Double
            Public Property ProjectId As String = ""
            Public Property Fase As Integer
            Public Property Kostsoort As Integer
            Public Property Btw As Integer
            Public Property Doorgeboekt As Integer
            Public Property Verdeeld As Boolean

        End Class


        ''' <summary>
        ''' Carries a supplier's name, number, VAT data, address and default booking values in one
        ''' row.
        ''' </summary>
        Private Class LeverancierRij
            Public Property Id As Integer
            Public Property Naam As String = ""
            Public Property Nummer As String = ""
            Public Property Btw As String = ""
            Public Property Titel As String = ""
            Public Property Straat As String = ""
            Public Property Postcode As String = ""
            Public Property PostcodeExtra As String = ""
            Public Property Gemeente As String = ""
            ''' <summary>
            ''' A Land of 0 means no country is set, and NieuweIngaveAsync treats that like the home
            ''' country when it fills in a missing VAT code.
            ''' </summary>
            Public Property Land As Integer
            Public Property Landcode As String = ""
            Public Property Termijn As Integer
            ''' <summary>
            ''' Kept as a plain integer. NieuweIngaveAsync compares the supplier's VAT type with
            ''' BtwType.Onbekend and replaces that value with BtwType.Normaal.
            ''' </summary>
            Public Property BtwType As Integer
            Public Property BtwCode As Integer
            Public Property Rekening As String = ""
            Public Property Ventilatie As Integer
            Public Property Korting As Double
            Public Property Onderaannemer As Boolean

            Public ReadOnly Property VolledigePostcode As String
                Get
                    ' An empty or one-character postcode, or one that starts with a digit, gets
                    ' the trimmed country code in front. For example, Landcode "BE" and Postcode
                    ' "2000" give "BE2000". With PostcodeExtra "A" the result is "BE2000 A". An
                    ' empty Postcode yields the country code alone.
                    Dim resultaat = Postcode.Trim
                    ' A postcode of two or more characters that starts with a letter, such as
                    ' "NL1234", is taken as already carrying its country and gets no prefix.
                    If resultaat.Length < 2 OrElse Char.IsDigit(resultaat(0)) Then
                        resultaat = Landcode.Trim & resultaat
                    End If
                    ' The extra part is only added when it is non-blank after trimming, so no
                    ' trailing space is left.
                    If PostcodeExtra.Trim <> "" Then
                        ' Both parts are trimmed, so Postcode " 2000 " with Landcode "BE" and
                        ' PostcodeExtra " A " still gives "BE2000 A".
                        resultaat &= " " & PostcodeExtra.Trim
                    End If
                    ' Kort gets a length of 15 here, next to 25 for the user name and 50 for the
                    ' account in NieuweIngaveAsync.
                    Return Kort(resultaat, 15)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' ProjectStandaardAsync reads its single row into this class through the aliases Naam,
        ''' Fase and Kostsoort. The ISNULL calls in that query mean Fase and Kostsoort are 0, not
        ''' Nothing, when a project has no standard values.
        ''' </summary>
        Private Class ProjectRij
            Public Property Naam As String = ""
            Public Property Fase As Integer
            Public Property Kostsoort As Integer
        End Class

        ''' <summary>
        ''' Extends AankoopIngave with stored values that the new-entry model lacks: the two
        ''' accounting flags that drive Reden, and MemoId, OrderPrice, OudMvh, OudBtw and
        ''' FactuurBetaald.
        ''' </summary>
        Private Class IngaveRij
            Inherits AankoopIngave

            ''' <summary>
            ''' These two flags drive Reden below: posting blocks changes outright, and approval
            ''' blocks them until it is cleared.
            ''' </summary>
            Public Property GoedBoekhouding As Boolean
            Public Property NaarBoekhouding As Boolean
            Public Property MemoId As Integer
            Public Property OrderPrice As Double
            Public Property OudMvh As Double
            Public Property OudBtw As Double
            Public Property FactuurBetaald As Boolean

            ''' <summary>
            ''' It is computed from the two flags on each read, so it changes as soon as either flag
            ''' does.
            ''' </summary>
            Public ReadOnly Property Reden As String
                Get
                    ' Posting is checked before approval, so when both flags are set the posted
                    ' message wins. An empty string means the entry is not locked by either flag.
                    If NaarBoekhouding Then
                        Return "Doorgeboekt naar de boekhouding: de factuur kan niet meer wijzigen (betalingen wel)."
                    ElseIf GoedBoekhouding Then
                        ' Payments stay allowed in both locked states; only the invoice itself is
                        ' blocked.
                        Return "Goedgekeurd voor boekhouding: zet dat vinkje eerst uit om de factuur te wijzigen, zoals in TALTENIX (betalingen kunnen wel)."
                    Else
                        Return ""
                    End If
                End Get
            End Property
        End Class

        Partial Private Class LijnRijDb
            ''' <summary>
            ''' This line shape keeps the account and sequence number, the same pair that orders
            ''' booking lines in HaalAsync, and splits VAT into a code, an amount and a Btwvak text.
            ''' </summary>
            Public Property Rekening As String = ""
            Public Property SeqNr As Integer
            Public Property Omschrijving As String = ""
            Public Property Debet As Double
            Public Property Credit As Double
            ''' <summary>
            ''' Unlike LijnRij, where Btw is a single Integer, VAT here is held both as a code and
            ''' as a Double amount.
            ''' </summary>
            Public Property BtwCode As Integer
            Public Property BtwBedrag As Double
            Public Property ProjectId As String = ""
            Public Property Fase As Integer
            Public Property Kostsoort As Integer
            Public Property Btwvak As String = ""
        End Class

    End Class
End Namespace
