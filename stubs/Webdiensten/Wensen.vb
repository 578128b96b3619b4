' Stand-in for the vendor's wishes portal Wensen.ashx (form posts with sleutel and actie), not that service. Customers
' and their keys start from Data/klanten.csv; wishes, votes, reactions and customers are kept in wensen.json.
' Administrators (beheerder) review, publish and answer wishes and hand out keys.
Public Class Wensen
    Implements IDienst

    Public ReadOnly Property Prefix As String = "/wensen/" Implements IDienst.Prefix

    Private Shared ReadOnly Opslag As New Opslag("wensen")
    Private Const Tijd As String = "yyyy-MM-ddTHH:mm:ss"
    Private Shared ReadOnly AlleenBeheer As String() = {"beoordeel", "tellers", "klanten", "klantnieuw", "klantsleutel", "klantactief"}

    Shared Sub New()
        If Opslag.Lijst("klanten").Count = 0 Then
            For Each k In Klanten.Lijst
                Opslag.Lijst("klanten").Add(New JsonObject From {{"id", Volgende("klanten")}, {"bedrijf", k("naam")}, {"contact", ""}, {"opmerking", ""},
                    {"sleutel", Normaal(k("wensensleutel"))}, {"beheerder", k("beheerder") = "1"}, {"actief", True},
                    {"aangemaakt", Date.Now.ToString(Tijd)}, {"sleutel_sinds", Date.Now.ToString(Tijd)}})
            Next
            Opslag.Bewaar()
        End If
    End Sub

    Private Shared Function Normaal(sleutel As String) As String
        Return If(sleutel, "").Replace("-", "").Replace(" ", "").Trim().ToUpperInvariant()
    End Function

    Private Shared Function Volgende(lijst As String) As Integer
        Return Opslag.Lijst(lijst).Select(Function(x) CInt(x("id"))).DefaultIfEmpty(0).Max() + 1
    End Function

    Private Shared Function NieuweSleutel() As String
        Dim h = Convert.ToHexString(Security.Cryptography.RandomNumberGenerator.GetBytes(16))
        Return $"{h.Substring(0, 8)}-{h.Substring(8, 4)}-{h.Substring(12, 4)}-{h.Substring(16, 4)}-{h.Substring(20)}"
    End Function

    Public Async Function BehandelAsync(ctx As HttpListenerContext, pad As String) As Task Implements IDienst.BehandelAsync
        Dim f = Await Http.LeesFormulierAsync(ctx)
        Dim status = 200
        Dim antwoord As JsonObject
        SyncLock Opslag
            Dim klant = Opslag.Lijst("klanten").FirstOrDefault(Function(k) CStr(k("sleutel")) = Normaal(f("sleutel")) AndAlso CBool(k("actief")))
            If klant Is Nothing Then
                status = 401
                antwoord = New JsonObject From {{"ok", False}, {"error", "Onbekende of ingetrokken sleutel."}}
            ElseIf AlleenBeheer.Contains(f("actie")) AndAlso Not CBool(klant("beheerder")) Then
                status = 403
                antwoord = New JsonObject From {{"ok", False}, {"error", "Enkel voor beheerders."}}
            Else
                klant("laatst_gebruikt") = Date.Now.ToString(Tijd)
                Try
                    antwoord = Actie(f, klant.AsObject())
                    Opslag.Bewaar()
                Catch ex As ArgumentException
                    status = 400
                    antwoord = New JsonObject From {{"ok", False}, {"error", ex.Message}}
                End Try
            End If
        End SyncLock
        Await Http.JsonAsync(ctx, status, antwoord)
    End Function

    Private Shared Function Getal(f As Specialized.NameValueCollection, naam As String) As Integer
        Dim n As Integer
        If Not Integer.TryParse(f(naam), n) Then Throw New ArgumentException($"Ongeldige waarde voor {naam}.")
        Return n
    End Function

    Private Shared Function Wens(id As Integer) As JsonObject
        Dim w = Opslag.Lijst("wensen").FirstOrDefault(Function(x) CInt(x("id")) = id)
        If w Is Nothing Then Throw New ArgumentException("Onbekende wens.")
        Return w.AsObject()
    End Function

    ''' <summary>A wish as this customer sees it: with its counts, own vote, and the requester for administrators.</summary>
    Private Shared Function Toon(w As JsonObject, klant As JsonObject) As JsonObject
        Dim beheer = CBool(klant("beheerder")), wie = CInt(klant("id"))
        Dim stemmen = w("stemmers").AsArray()
        Dim uit As New JsonObject
        For Each veld In {"id", "titel", "omschrijving", "onderdeel", "status", "gepubliceerd", "reden", "versie", "samengevoegd_met", "aangemaakt", "gewijzigd", "waarom", "door"}
            uit(veld) = w(veld)?.DeepClone()
        Next
        uit("eigen") = CInt(w("klant")) = wie
        uit("stemmen") = stemmen.Count
        uit("gestemd") = stemmen.Any(Function(s) CInt(s("klant")) = wie)
        uit("reacties") = w("reactielijst").AsArray().Count
        uit("voorbeeld") = False
        If beheer Then
            uit("aanvrager") = KlantNaam(CInt(w("klant")))
            uit("notitie") = w("notitie")?.DeepClone()
        End If
        Return uit
    End Function

    Private Shared Function KlantNaam(id As Integer) As String
        Return CStr(Opslag.Lijst("klanten").FirstOrDefault(Function(k) CInt(k("id")) = id)?("bedrijf"))
    End Function

    Private Shared Function Actie(f As Specialized.NameValueCollection, klant As JsonObject) As JsonObject
        Dim rijen As New JsonArray()
        Dim uit As New JsonObject From {{"ok", True}}
        Dim beheer = CBool(klant("beheerder")), wie = CInt(klant("id"))
        Dim nu = Date.Now.ToString(Tijd)
        Dim zichtbaar = Function(w As JsonNode) beheer OrElse CBool(w("gepubliceerd")) OrElse CInt(w("klant")) = wie
        Select Case f("actie")
            Case "wie"
                rijen.Add(New JsonObject From {{"bedrijf", CStr(klant("bedrijf"))}, {"beheerder", beheer}})
            Case "lijst"
                For Each w In Opslag.Lijst("wensen").Where(zichtbaar)
                    rijen.Add(Toon(w.AsObject(), klant))
                Next
            Case "detail"
                Dim w = Wens(Getal(f, "id"))
                If Not zichtbaar(w) Then Throw New ArgumentException("Onbekende wens.")
                rijen.Add(Toon(w, klant))
                uit("reacties") = New JsonArray(w("reactielijst").AsArray().Select(Function(r)
                                                                                     Dim c = r.DeepClone().AsObject()
                                                                                     c("bedrijf") = KlantNaam(CInt(r("klant")))
                                                                                     c("van") = If(CStr(r("van")) = "beheer", "taltenix", If(CInt(r("klant")) = wie, "eigen", "klant"))
                                                                                     c.Remove("klant")
                                                                                     Return CType(c, JsonNode)
                                                                                 End Function).ToArray())
                uit("stemmers") = New JsonArray(w("stemmers").AsArray().Select(Function(s) CType(New JsonObject From {{"bedrijf", KlantNaam(CInt(s("klant")))}, {"gestemd", CStr(s("gestemd"))}}, JsonNode)).ToArray())
            Case "nieuw"
                If If(f("titel"), "").Trim() = "" Then Throw New ArgumentException("Geef een titel.")
                Dim id = Volgende("wensen")
                Opslag.Lijst("wensen").Add(New JsonObject From {
                    {"id", id}, {"titel", f("titel").Trim()}, {"omschrijving", If(f("omschrijving"), "")}, {"onderdeel", If(f("onderdeel"), "")},
                    {"waarom", If(f("waarom"), "")}, {"door", If(f("door"), "")}, {"klant", wie}, {"status", 0}, {"gepubliceerd", False},
                    {"reden", ""}, {"versie", ""}, {"notitie", ""}, {"samengevoegd_met", 0}, {"beoordeeld", False}, {"aangemaakt", nu}, {"gewijzigd", nu},
                    {"stemmers", New JsonArray(New JsonObject From {{"klant", wie}, {"gestemd", nu}})}, {"reactielijst", New JsonArray()}})
                rijen.Add(New JsonObject From {{"id", id}})
            Case "stem"
                Dim w = Wens(Getal(f, "id"))
                Dim stemmers = w("stemmers").AsArray()
                Dim eigen = stemmers.FirstOrDefault(Function(s) CInt(s("klant")) = wie)
                If f("aan") = "1" AndAlso eigen Is Nothing Then stemmers.Add(New JsonObject From {{"klant", wie}, {"gestemd", nu}})
                If f("aan") <> "1" AndAlso eigen IsNot Nothing Then stemmers.Remove(eigen)
                rijen.Add(New JsonObject From {{"stemmen", stemmers.Count}})
            Case "reageer"
                Dim w = Wens(Getal(f, "id"))
                If If(f("tekst"), "").Trim() = "" Then Throw New ArgumentException("Geef een reactie.")
                Reactie(w, wie, 0, Nothing, f("tekst").Trim(), f("door"), If(beheer, "beheer", "klant"))
            Case "beoordeel"
                Dim w = Wens(Getal(f, "id"))
                Dim nieuweStatus = Getal(f, "status")
                For Each veld In {"titel", "omschrijving", "onderdeel"}
                    If f(veld) IsNot Nothing Then w(veld) = f(veld)
                Next
                Dim samen = If(Integer.TryParse(f("samenvoegen"), Nothing), CInt(f("samenvoegen")), 0)
                If samen <> 0 Then
                    Wens(samen)
                    w("samengevoegd_met") = samen
                    Reactie(w, wie, 3, Nothing, If(f("reden"), ""), f("door"), "beheer")
                ElseIf nieuweStatus <> CInt(w("status")) OrElse Not CBool(w("beoordeeld")) Then
                    Reactie(w, wie, 1, nieuweStatus, If(f("reden"), ""), f("door"), "beheer")
                End If
                w("versie") = If(f("versie"), "")
                w("status") = nieuweStatus
                w("gepubliceerd") = f("gepubliceerd") = "1"
                w("reden") = If(f("reden"), "")
                w("notitie") = If(f("notitie"), "")
                w("beoordeeld") = True
                w("gewijzigd") = nu
            Case "tellers"
                rijen.Add(New JsonObject From {{"te_beoordelen", Opslag.Lijst("wensen").AsEnumerable().Count(Function(w) Not CBool(w("beoordeeld")))}})
            Case "klanten"
                For Each k In Opslag.Lijst("klanten")
                    Dim id = CInt(k("id"))
                    Dim rij = k.DeepClone().AsObject()
                    rij.Remove("sleutel")
                    rij("sleutel_einde") = CStr(k("sleutel")).Substring(28)
                    rij("wensen") = Opslag.Lijst("wensen").AsEnumerable().Count(Function(w) CInt(w("klant")) = id)
                    rij("stemmen") = Opslag.Lijst("wensen").Sum(Function(w) w("stemmers").AsArray().AsEnumerable().Count(Function(s) CInt(s("klant")) = id))
                    rijen.Add(rij)
                Next
            Case "klantnieuw"
                If If(f("bedrijf"), "").Trim() = "" Then Throw New ArgumentException("Geef de naam van het bedrijf.")
                Dim sleutel = NieuweSleutel()
                Dim id = Volgende("klanten")
                Opslag.Lijst("klanten").Add(New JsonObject From {{"id", id}, {"bedrijf", f("bedrijf").Trim()}, {"contact", If(f("contact"), "")},
                    {"opmerking", If(f("opmerking"), "")}, {"sleutel", Normaal(sleutel)}, {"beheerder", f("beheerder") = "1"}, {"actief", True},
                    {"aangemaakt", nu}, {"sleutel_sinds", nu}})
                rijen.Add(New JsonObject From {{"id", id}, {"sleutel", sleutel}})
            Case "klantsleutel", "klantactief"
                Dim k = Opslag.Lijst("klanten").FirstOrDefault(Function(x) CInt(x("id")) = Getal(f, "id"))
                If k Is Nothing Then Throw New ArgumentException("Onbekende klant.")
                If f("actie") = "klantactief" Then
                    k("actief") = f("actief") = "1"
                Else
                    Dim sleutel = NieuweSleutel()
                    k("sleutel") = Normaal(sleutel)
                    k("sleutel_sinds") = nu
                    rijen.Add(New JsonObject From {{"id", CInt(k("id"))}, {"sleutel", sleutel}})
                End If
            Case Else
                Throw New ArgumentException("Onbekende actie: " & f("actie"))
        End Select
        uit("rows") = rijen
        Return uit
    End Function

    Private Shared Sub Reactie(w As JsonObject, klant As Integer, soort As Integer, status As Integer?, tekst As String, door As String, van As String)
        Dim lijst = w("reactielijst").AsArray()
        Dim r As New JsonObject From {{"id", lijst.Select(Function(x) CInt(x("id"))).DefaultIfEmpty(0).Max() + 1}, {"soort", soort},
            {"versie", CStr(w("versie"))}, {"tekst", tekst}, {"aangemaakt", Date.Now.ToString(Tijd)}, {"van", van}, {"door", If(door, "")}, {"klant", klant}}
        If status.HasValue Then r("status") = status.Value
        lijst.Add(r)
        w("gewijzigd") = Date.Now.ToString(Tijd)
    End Sub
End Class
