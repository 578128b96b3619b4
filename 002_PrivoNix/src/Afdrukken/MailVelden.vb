Namespace Afdrukken

    ''' <summary>
    ''' Module-level lists, so every caller shares the same list objects.
    ''' </summary>
    Public Module MailVelden

        ''' <summary>
        ''' Six entries, each a named tuple of token and Dutch description. List keeps insertion
        ''' order, so anyone enumerating it gets the tokens in exactly this order. The field is not
        ''' ReadOnly, so the property below returns whichever list the field holds when it is read.
        ''' </summary>
        Private _Aanmaning As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@NAME", Omschrijving:="naam van de klant"),
            (Veld:="@CONTACTNAME", Omschrijving:="contactpersoon"),
            (Veld:="@NIVEAU", Omschrijving:="welke aanmaning: herinnering, tweede aanmaning, ..."),
            (Veld:="@FACTUREN", Omschrijving:="tabel met de vervallen facturen"),
            (Veld:="@TOTAL", Omschrijving:="totaal te betalen"),
            (Veld:="@DATUM", Omschrijving:="datum van vandaag")}

        Private _Afspraak As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@ID", Omschrijving:="nummer van de werkbon"),
            (Veld:="@NAME", Omschrijving:="naam van de klant"),
            (Veld:="@CONTACTNAME", Omschrijving:="contactpersoon (anders de klant)"),
            (Veld:="@WANNEER", Omschrijving:="dag en uur, bv. donderdag 22 oktober 2026 tussen 13:00 en 15:00"),
            (Veld:="@DATUM", Omschrijving:="datum, bv. 22/10/2026"),
            (Veld:="@VAN", Omschrijving:="beginuur"),
            (Veld:="@TOT", Omschrijving:="einduur"),
            (Veld:="@ADRES", Omschrijving:="adres van de werf (anders van de klant)"),
            (Veld:="@TECHNIEKERS", Omschrijving:="de technieker(s)"),
            (Veld:="@SAMEN", Omschrijving:="de andere techniekers (in de mail aan een technieker)"),
            (Veld:="@WAT", Omschrijving:="wat moet er gebeuren (werkbeschrijving)"),
            (Veld:="@TELEFOON", Omschrijving:="telefoon van de klant"),
            (Veld:="@RELATIONREF", Omschrijving:="referentie van de klant")}

        Private _Alle As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@ID", Omschrijving:="nummer van het document"),
            (Veld:="@DATE", Omschrijving:="datum"),
            (Veld:="@DUEDATE", Omschrijving:="vervaldag"),
            (Veld:="@OGM", Omschrijving:="gestructureerde mededeling"),
            (Veld:="@TOTALEXCL", Omschrijving:="totaal excl. btw"),
            (Veld:="@TOTALINCL", Omschrijving:="totaal incl. btw"),
            (Veld:="@RELATIONNAME", Omschrijving:="naam van de klant"),
            (Veld:="@CONTACTNAME", Omschrijving:="contactpersoon"),
            (Veld:="@RELATIONREF", Omschrijving:="referentie van de klant"),
            (Veld:="@REF", Omschrijving:="onze referentie"),
            (Veld:="@PROJECTID", Omschrijving:="projectnummer"),
            (Veld:="@PROJECTNAME", Omschrijving:="projectnaam"),
            (Veld:="@PAYMENTTERM", Omschrijving:="betalingstermijn"),
            (Veld:="@STREET", Omschrijving:="straat"),
            (Veld:="@ZIPCODE", Omschrijving:="postcode"),
            (Veld:="@CITY", Omschrijving:="gemeente"),
            (Veld:="@VATNUMBER", Omschrijving:="btw-nummer"),
            (Veld:="@REMARK1", Omschrijving:="opmerking 1"),
            (Veld:="@REMARK2", Omschrijving:="opmerking 2"),
            (Veld:="@RESOURCE1", Omschrijving:="gemaakt door"),
            (Veld:="@INVOICECOMPANY", Omschrijving:="facturatiebedrijf (van de factuur, anders van het project)")}

        Private _Mailing As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@NAME", Omschrijving:="naam van de klant of relatie"),
            (Veld:="@CONTACTNAME", Omschrijving:="contactpersoon (anders de naam van de relatie)"),
            (Veld:="@EMAIL", Omschrijving:="e-mailadres van de ontvanger"),
            (Veld:="@DATUM", Omschrijving:="datum van vandaag")}

        ''' <summary>
        ''' The only list written in lower case. Keep the tokens exactly as written, since nothing
        ''' shown says matching ignores case.
        ''' </summary>
        Private _Automatisatie As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@soort", Omschrijving:="soort document, bv. Werkbon"),
            (Veld:="@nummer", Omschrijving:="nummer van het document"),
            (Veld:="@klant", Omschrijving:="naam van de klant"),
            (Veld:="@omschrijving", Omschrijving:="omschrijving van het document"),
            (Veld:="@status", Omschrijving:="nieuwe status"),
            (Veld:="@vorigestatus", Omschrijving:="status ervoor"),
            (Veld:="@toestand", Omschrijving:="toestand, bv. Afgewerkt"),
            (Veld:="@door", Omschrijving:="wie het laatst wijzigde")}

        ''' <summary>
        ''' Every token here carries the D_ prefix, so none overlaps with tokens in the other lists.
        ''' </summary>
        Private _MapDossier As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@D_NUMBER", Omschrijving:="dossiernummer"),
            (Veld:="@D_PROJECT_NAME", Omschrijving:="naam van het dossier"),
            (Veld:="@D_PROJECT_DESCR", Omschrijving:="onderwerp"),
            (Veld:="@D_DATE", Omschrijving:="datum"),
            (Veld:="@D_START_DATE", Omschrijving:="startdatum"),
            (Veld:="@D_TENDER_DATE", Omschrijving:="datum aanbesteding"),
            (Veld:="@D_DESIGNER", Omschrijving:="ontwerper"),
            (Veld:="@D_EXTRA_1", Omschrijving:="extra veld 1"),
            (Veld:="@D_EXTRA_2", Omschrijving:="extra veld 2"),
            (Veld:="@D_EXTRA_3", Omschrijving:="extra veld 3"),
            (Veld:="@D_EXTRA_4", Omschrijving:="extra veld 4"),
            (Veld:="@D_EXTRA_5", Omschrijving:="extra veld 5")}

        Private _MapRelatie As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@ID", Omschrijving:="nummer van de relatie"),
            (Veld:="@NAME", Omschrijving:="naam"),
            (Veld:="@TITLE", Omschrijving:="titel"),
            (Veld:="@STREET", Omschrijving:="straat"),
            (Veld:="@ZIPCODE", Omschrijving:="postcode"),
            (Veld:="@CITY", Omschrijving:="gemeente"),
            (Veld:="@TEL1", Omschrijving:="telefoon"),
            (Veld:="@TEL2", Omschrijving:="telefoon 2"),
            (Veld:="@MOBILE", Omschrijving:="gsm"),
            (Veld:="@FAX", Omschrijving:="fax"),
            (Veld:="@EMAIL", Omschrijving:="e-mail"),
            (Veld:="@WEBSITE", Omschrijving:="website"),
            (Veld:="@VAT", Omschrijving:="btw-nummer"),
            (Veld:="@RPR", Omschrijving:="RPR"),
            (Veld:="@REMARK", Omschrijving:="opmerking")}

        Private _MapProject As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@PROJECTID", Omschrijving:="projectnummer"),
            (Veld:="@PROJECTNAME", Omschrijving:="omschrijving van het project"),
            (Veld:="@DATEPROJECT", Omschrijving:="datum van het project"),
            (Veld:="@PROJECTMANAGER", Omschrijving:="projectleider"),
            (Veld:="@YARDMANAGER", Omschrijving:="werfleider"),
            (Veld:="@DOSSIERID", Omschrijving:="dossier"),
            (Veld:="@RELATIONNAME", Omschrijving:="naam van de klant"),
            (Veld:="@RELATIONTITLE", Omschrijving:="titel van de klant"),
            (Veld:="@STREET", Omschrijving:="straat"),
            (Veld:="@ZIPCODE", Omschrijving:="postcode"),
            (Veld:="@CITY", Omschrijving:="gemeente"),
            (Veld:="@TEL", Omschrijving:="telefoon"),
            (Veld:="@FAX", Omschrijving:="fax"),
            (Veld:="@VATNUMBER", Omschrijving:="btw-nummer"),
            (Veld:="@REF", Omschrijving:="referentie"),
            (Veld:="@RELATIONREF", Omschrijving:="referentie van de klant")}

        Private _MapWerknemer As New List(Of (Veld As String, Omschrijving As String)) From {
            (Veld:="@ID", Omschrijving:="code van de werknemer"),
            (Veld:="@EMPLOYEEID", Omschrijving:="nummer"),
            (Veld:="@NAME", Omschrijving:="naam"),
            (Veld:="@PERSREGISTERNR", Omschrijving:="personeelsnummer"),
            (Veld:="@FUNCTIE", Omschrijving:="functie"),
            (Veld:="@STREET", Omschrijving:="straat"),
            (Veld:="@ZIPCODE", Omschrijving:="postcode"),
            (Veld:="@CITY", Omschrijving:="gemeente"),
            (Veld:="@TEL", Omschrijving:="telefoon"),
            (Veld:="@MOBILE", Omschrijving:="gsm"),
            (Veld:="@EMAIL", Omschrijving:="e-mail"),
            (Veld:="@INDIENST", Omschrijving:="datum in dienst"),
            (Veld:="@UITDIENST", Omschrijving:="datum uit dienst")}

        ''' <summary>
        ''' Hands out the shared list itself, typed as IReadOnlyList. Nothing is copied, so callers
        ''' get no Add through this type but all see the same instance. The same applies to the
        ''' properties below.
        ''' </summary>
        Public ReadOnly Property Aanmaning() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                ' Module members are Shared, so the field initializers above have run before this
                ' getter first returns. Since nothing shown reassigns the field, every call yields
                ' the same reference.
                Return _Aanmaning
            End Get
        End Property

        Public ReadOnly Property Afspraak() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _Afspraak
            End Get
        End Property

        ''' <summary>
        ''' The return type repeats the element names Veld and Omschrijving, so callers can write
        ''' entry.Veld and entry.Omschrijving instead of Item1 and Item2.
        ''' </summary>
        Public ReadOnly Property Alle() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _Alle
            End Get
        End Property

        Public ReadOnly Property Mailing() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _Mailing
            End Get
        End Property

        ''' <summary>
        ''' Returns the lower-case tokens as stored, and nothing in this getter changes their case.
        ''' </summary>
        Public ReadOnly Property Automatisatie() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _Automatisatie
            End Get
        End Property

        Public ReadOnly Property MapDossier() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _MapDossier
            End Get
        End Property

        Public ReadOnly Property MapRelatie() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _MapRelatie
            End Get
        End Property

        Public ReadOnly Property MapProject() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                Return _MapProject
            End Get
        End Property

        Public ReadOnly Property MapWerknemer() As IReadOnlyList(Of (Veld As String, Omschrijving As String))
            Get
                ' The last of nine getters, each returning its field directly with no filtering,
                ' sorting or merging.
                Return _MapWerknemer
            End Get
        End Property

    End Module

End Namespace
