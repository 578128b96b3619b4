Imports System.Net.Http
Imports System.Text
Imports System.Xml.Linq
Imports Dapper

Namespace Beheer

    Public NotInheritable Class Onderhoudscontract

#Region "Constanten"

        ''' <summary>
        ''' SOAP endpoint that ControleerVormAsync posts every maintenance lookup to.
        ''' </summary>
        Public Const BoapiAdres As String = "https://api.boapi.example/boapi/boapi.asmx"
        ' Licenties die nooit gecontroleerd worden
        Private Shared ReadOnly UitzonderingLicenties As String() =
            {"TEST", "B_C_LOMMEL", "CAFCAHD", "DEMO ELEKTRO"}
        ''' <summary>
        ''' Entries are compared with the digits-only form from GewoonBtw, so they must contain
        ''' digits only.
        ''' </summary>
        Private Shared ReadOnly UitzonderingBtw As String() =
            {"0471680811"}
        ''' <summary>
        ''' Compared case-insensitively with a result's contract_type; only these types count as a
        ''' valid contract in Beoordeel.
        ''' </summary>
        Private Shared ReadOnly GoedeTypes As String() = {"TALTENIX SW ABONNEMENT", "TALTENIX SOFTWARE"}

#End Region

#Region "Constructor"

        ''' <summary>
        ''' The private constructor blocks instantiation, so every member is used through the class.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Methoden"

        ' BTW-nummer zonder alle niet-cijfer-karakters
        Public Shared Function GewoonBtw(btw As String) As String
            ' A null input gives an empty string, so callers never get Nothing back.
            Return New String(If(btw, "").Where(Function(c) Char.IsDigit(c)).ToArray)
        End Function

        ''' <summary>
        ''' The licence name is trimmed and matched ignoring case; the VAT number is reduced to its
        ''' digits and then matched exactly, so spacing, dots or a country prefix do not matter.
        ''' </summary>
        Public Shared Function IsUitzondering(licentie As String, btw As String) As Boolean
            Return UitzonderingLicenties.Contains(If(licentie, "").Trim, StringComparer.OrdinalIgnoreCase) OrElse
                UitzonderingBtw.Contains(GewoonBtw(btw))
        End Function

        ' Verschillende BTW-voorstellingen die vaak voorkomen
        Public Shared Function BtwVormen(btw As String) As String()
            Dim opgekuist = If(btw, "").Replace(" ", "").Replace(".", "") _
                .Replace(ChrW(160), "").Trim.ToUpperInvariant
            Dim zonderBe As String = GewoonBtw(btw)
            Dim resultaat As New List(Of String)
            ' Example: "BE 0123.456.789" gives "BE0123456789" and "0123456789"; the third form
            ' equals the first and is dropped, so two forms are tried, in this order.
            For Each v As String In {opgekuist, zonderBe, If(zonderBe = "", "", "BE" & zonderBe)}
                If v <> "" AndAlso Not resultaat.Contains(v) Then
                    resultaat.Add(v)
                End If
            Next
            Return resultaat.ToArray
        End Function

        ''' <summary>
        ''' The checks run in a fixed order: first a Results element whose Status is Error, then a
        ''' Results element that has a Value child but neither a status nor a contract_type child,
        ''' then any SOAP Fault. Each of these gives Onbekend, so an error is never reported as a
        ''' missing contract. Only after that does an approved contract of a good type give Geldig.
        ''' </summary>
        Public Shared Function Beoordeel(antwoord As String) As (staat As Contractstaat, toelichting As String)
            Dim boapi As XDocument
            Try
                boapi = XDocument.Parse(antwoord)
            Catch exc As Exception
                Return (Contractstaat.Onbekend, "Geen leesbaar antwoord van de BOAPI.")
            End Try
            ' Element names are matched on the local name only, so namespaces in the answer have
            ' no effect; a missing child yields an empty string, not Nothing.
            Dim waarde = Function(e As XElement, naam As String) _
                If(e.Elements.FirstOrDefault(Function(x) x.Name.LocalName.Equals(naam, StringComparison.OrdinalIgnoreCase))?.Value, "").Trim
            Dim boapiInfo As List(Of XElement) = boapi.Descendants.Where(
                Function(e) e.Name.LocalName = "Results").ToList
            ' Returns true when a child with that name exists, whatever its content.
            Dim leeg = Function(e As XElement, naam As String) e.Elements.Any(
                Function(x) x.Name.LocalName.Equals(naam, StringComparison.OrdinalIgnoreCase))
            For Each boapiValue In boapiInfo
                If waarde(boapiValue, "Status").Equals("Error", StringComparison.OrdinalIgnoreCase) Then
                    Return (Contractstaat.Onbekend, "BOAPI: " & waarde(boapiValue, "Message"))
                End If
                If leeg(boapiValue, "Value") AndAlso
                        Not leeg(boapiValue, "status") AndAlso Not leeg(boapiValue, "contract_type") Then
                    Return (Contractstaat.Onbekend, "BOAPI: " & waarde(boapiValue, "Value"))
                End If
            Next
            If boapi.Descendants.Any(Function(e) e.Name.LocalName = "Fault") Then
                Return (Contractstaat.Onbekend, $"BOAPI gaf een fout.")
            End If
            For Each boapiValue In boapiInfo
                If waarde(boapiValue, "status").Equals("GOEDGEKEURD", StringComparison.OrdinalIgnoreCase) AndAlso
                        GoedeTypes.Contains(waarde(boapiValue, "contract_type"), StringComparer.OrdinalIgnoreCase) Then
                    Return (Contractstaat.Geldig, "")
                End If
            Next
            ' NietGeldig means the service answered cleanly; the text tells apart no results at
            ' all from results that were not approved or not of a good type.
            Return (Contractstaat.NietGeldig,
                If(boapiInfo.Count = 0,
                "Geen onderhoudscontract gevonden.",
                "Geen goedgekeurd onderhoudscontract voor TALTENIX-software."))
        End Function

        Private Shared Async Function ControleerVormAsync(
            login As String,
            wachtwoord As String,
            vat As String,
            annuleer As Threading.CancellationToken) As Task(Of (staat As Contractstaat, toelichting As String))
            ' The VAT value is escaped here, and XElement escapes the whole inner document again
            ' when it is serialized, so it travels as text inside vstrXML.
            Dim callXml As String = $"<T><R><vat>{Security.SecurityElement.Escape(vat)}</vat></R></T>"
            Dim boapiDoc As XDocument = New XDocument(
                New XElement(XName.Get("Envelope", "http://schemas.xmlsoap.org/soap/envelope/"),
                    New XElement(XName.Get("Body", "http://schemas.xmlsoap.org/soap/envelope/"),
                        New XElement(XName.Get("DoAction", "http://boapi.example/"),
                            New XElement(XName.Get("vstrAction", "http://boapi.example/"), "MaintenanceFind"),
                            New XElement(XName.Get("vstrLogin", "http://boapi.example/"), login),
                            New XElement(XName.Get("vstrPassword", "http://boapi.example/"), wachtwoord),
                            New XElement(XName.Get("vstrXML", "http://boapi.example/"), callXml)))))
            Dim antwoordInhoud As String
            Try
                ' Each call creates its own client with a 20-second limit, and the client and
                ' content are disposed when the call ends.
                Using proxy As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(20)},
                        content = New StringContent(boapiDoc.ToString(SaveOptions.DisableFormatting), Encoding.UTF8, "text/xml")
                    content.Headers.Add("SOAPAction", """http://boapi.example/DoAction""")
                    Using antwoord = Await proxy.PostAsync(BoapiAdres, content, annuleer)
                        ' The body is read before the status check; a non-success code is reported
                        ' with its number and the body is not evaluated.
                        antwoordInhoud = Await antwoord.Content.ReadAsStringAsync(annuleer)
                        If Not antwoord.IsSuccessStatusCode() Then
                            Return (Contractstaat.Onbekend, $"BOAPI antwoordde {CType(antwoord.StatusCode, Integer)}")
                        End If
                    End Using
                End Using
            Catch exc As Exception
                Return (Contractstaat.Onbekend, $"BOAPI niet bereikbaar: {exc.Message}")
            End Try
            Return Beoordeel(antwoordInhoud)
        End Function

        Public Shared Async Function BedrijfAsync(
            db As TaltenixDatabase) As Task(Of (licentie As String, btw As String))
            ' ISNULL around each subquery means the query always returns exactly one row, with
            ' empty strings when the table has no row, so QueryFirstAsync does not fail on an
            ' empty table.
            Using verbinding = Await db.OpenAsync(Nothing)
                Return Await verbinding.QueryFirstAsync(Of (licentie As String, btw As String)) _
                    ($"SELECT ISNULL((SELECT TOP (1) license_name FROM {db.SchemaPrefix}[system]), N''), " &
                     "ISNULL((SELECT TOP (1) vat FROM TALTENIX.[system]), N'')")
            End Using
        End Function

        ''' <summary>
        ''' Voert de controlevragen uit aan de hand van de gegeven gegevens.
        ''' </summary>
        ''' <returns>De staat van het onderhoudscontract en een toelichting.</returns>
        Public Shared Async Function ControleerAsync(
                login As String,
                wachtwoord As String,
                btw As String,
                Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of (staat As Contractstaat, toelichting As String))
            ' This default is only returned when BtwVormen yields no forms, for example for a null
            ' or blank VAT number, and then the service is never called.
            Dim resultaat As (staat As Contractstaat, toelichting As String) =
                (Contractstaat.NietGeldig, "Geen onderhoudscontract gevonden.")
            For Each vorm In BtwVormen(btw)
                resultaat = Await ControleerVormAsync(login, wachtwoord, vorm, annuleer)
                ' Both Geldig and Onbekend stop the loop, so a service error on the first form
                ' ends the check without trying the other forms.
                If resultaat.staat <> Contractstaat.NietGeldig Then
                    Return resultaat
                End If
            Next
            Return resultaat
        End Function

#End Region

    End Class

End Namespace
