Imports System.Text.Json

Namespace Relaties

''' <summary>Algemene regels i.v.m. relaties.</summary>
Public Module RelatieRegels

    ''' <summary>Id van de soort btw-bereking: 2 normaal (indien zelfde land), 3 met btw van het klantenland (medecontractant).</summary>
    Public Const BtwNormaal As Integer = 2

    ''' <summary>Id van de soort btw-bereking: 2 normaal (indien zelfde land), 3 met btw van het klantenland (medecontractant).</summary>
    Public Const BtwMedecontractant As Integer = 3

    ''' <summary>Id van het land België.</summary>
    Public Const Belgie As Integer = 1

    ''' <summary>Voor een btw-type met een vast tarief geeft het tarief, voor andere geeft null.</summary>
    Public Function VastPercentage(btwType As Integer) As Double?
        ' Nothing means there is no fixed rate, so BtwCombinatieFout accepts any percentage.
        Select Case btwType
            ' Vrijgesteld / verlegd: geen btw
            Case BtwMedecontractant, 5, 6, 10 To 12, 14 To 21
                Return 0
            ' Buitenlandse medecontractant met verhoging
            Case 13
                Return 6
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Geeft een foutboodschap als het percentage niet overeenkomt met het gekozen btw-type
    ''' (bv. vrijgesteld maar 21 % ingevuld), of "" als het klopt. Btw-type 13 (buitenlandse
    ''' medecontractant met verhoging) laat zowel het normale als het verhoogde tarief toe.
    ''' </summary>
    Public Function BtwCombinatieFout(btwType As Integer, typeNaam As String, percentage As Double?) As String
        ' A missing rate is an error for every type, including types without a fixed rate.
        If Not percentage.HasValue Then Return "Kies het btw-tarief."

        Dim verplicht As Double? = VastPercentage(btwType)
        If Not verplicht.HasValue Then Return ""

        Dim p As Double = percentage.Value

        ' Buitenlandse medecontractant met verhoging: normaal of verhoogd tarief is ok
        If btwType = 13 AndAlso (Math.Abs(p - 6) < 0.001 OrElse Math.Abs(p - 12) < 0.001) Then Return ""

        ' Doubles match within 0.001. For type 13 the message names 6 %, even though 12 % also
        ' passes.
        If Math.Abs(p - verplicht.Value) < 0.001 Then Return ""

        Dim naam As String = If(String.IsNullOrWhiteSpace(typeNaam), VtF($"btw-type {btwType}"), typeNaam.Trim())

        Return VtF($"Btw-type ‘{naam}’ en een tarief van {p:0.##} % gaan niet samen: dat moet {verplicht.Value:0.##} % zijn.")
    End Function

    ''' <summary>
    ''' Geeft een foutboodschap voor enkele validatieregels in het btw-nummer, gebaseerd op
    ''' relatie en land. Geeft "" als de informatie is voldaan.
    ''' </summary>
    ''' <param name="controlecijfers">Of het Belgische controlecijfers gecontroleerd worden, bv.
    ''' Foutieve gegevens kunnen gewone fouten zijn, maar ook een onvolledig overgegeven nummer.</param>
    Public Function BtwFout(btwType As Integer, btw As String, land As Integer, landcode As String,
                            Optional controlecijfers As Boolean = True) As String
        btw = If(btw, "").Trim
        landcode = If(landcode, "").Trim

        ' Leeg is enkel een fout voor een normaal btw-nummer of een medecontractant
        Dim leeg As Boolean = (btw = "" OrElse String.Equals(btw, landcode, StringComparison.OrdinalIgnoreCase))

        ' A value holding only the country prefix, such as the bare country code, counts as empty.
        If (btwType = BtwNormaal OrElse btwType = BtwMedecontractant) AndAlso leeg Then
            Return If(btwType = BtwMedecontractant,
                      "Bij een medecontractant is het btw-nummer verplicht.",
                      "Bij btw-type Normaal is het btw-nummer verplicht.")
        End If

        ' Every other type accepts an empty number without further checks.
        If leeg Then Return ""

        ' Any country except Belgium. Without a country code the prefix is not checked.
        If land > 1 AndAlso landcode <> "" AndAlso Not btw.StartsWith(landcode, StringComparison.OrdinalIgnoreCase) Then
            Return VtF($"Ongeldig btw-nummer voor dit land: het moet beginnen met {landcode}.")
        End If

        If controlecijfers AndAlso land = Belgie AndAlso Not GeldigBelgischBtw(btw) Then
            Return "Ongeldig Belgisch btw-nummer (de controlecijfers kloppen niet). Bv. BE0123456749."
        End If

        Return ""
    End Function

    ''' <summary>Controleert een Belgisch btw-nummer met het modulo-97-algoritme.</summary>
    ''' <param name="btw">Belgisch btw-nummer, in de vorm BE0123.456.749 of 0123456749.</param>
    Public Function GeldigBelgischBtw(btw As String) As Boolean
        Dim nummer As String = (If(btw, "")).Trim.ToUpperInvariant()
        If nummer.StartsWith("BE") Then nummer = nummer.Substring(2).Trim()
        nummer = nummer.Replace(".", "").Replace(" ", "")

        ' Een voorloopnul van het ondernemingsnummer wordt ook genegeerd
        If nummer.Length > 9 AndAlso nummer.StartsWith("0") Then nummer = nummer.Substring(1)

        ' Example BE0123.456.749 becomes 123456749 after removing BE, the dots and the leading
        ' zero. Fewer than nine digits, any other character or an empty value is invalid.
        If nummer.Length < 9 OrElse Not nummer.All(AddressOf Char.IsDigit) Then Return False

        Dim basis As Long
        ' A base too long for Long fails to parse and gives False.
        If Not Long.TryParse(nummer.Substring(0, nummer.Length - 2), basis) Then Return False

        Dim controle As Integer = CInt(nummer.Substring(nummer.Length - 2))

        ' Check digits: 1234567 mod 97 = 48 and 97 − 48 = 49, which matches the last two digits. A
        ' base divisible by 97 needs check digits 97.
        Return controle = 97 - CInt(basis Mod 97)
    End Function

    ''' <summary>Normaliseert een btw-nummer als BE0123456749.</summary>
    Public Function NormaalBtw(btw As String) As String
        Dim t As String = (If(btw, "")).ToUpperInvariant()
        ' Only uppercased letters and digits remain, so "be 0123.456.749" becomes BE0123456749.
        t = New String(t.Where(Function(c As Char) Char.IsLetterOrDigit(c)).ToArray())

        If t = "" Then Return ""

        If Char.IsDigit(t(0)) Then
            t = "BE" & t
        End If

        ' BE followed by nine digits gets the leading zero: BE123456749 becomes BE0123456749.
        If t.StartsWith("BE") AndAlso t.Length = 11 Then
            t = "BE0" & t.Substring(2)
        End If

        Return t

    End Function

    ''' <summary>Geeft de default-taal (id) op basis van de postcode.</summary>
    ''' <remarks>Onbekendheden (nog)
    ''' 1300–1499 waals-brabant: soms taal:vlaams, waterloo: frans
    ''' 1950. vooral fr, de vlaamse buurt rond Kraainem is nl, subpostkantoor in kraainem.
    ''' 4700–4799 Eupen: duits. enkele straten: frans (vooral rond het klooster): Couvent
    ''' https://nl.wikipedia.org/wiki/Lijst_van_postnummers_in_Belgi%C3%AB
    ''' </remarks>
    Public Function TaalVolgensPostcode(postcode As String) As Integer?
        Dim pc As Integer
        ' Non-digits are dropped, so "B-9000" gives 9000. "1000 Brussel 2" gives 10002, which is
        ' out of range and returns Nothing.
        Dim reiniging As String = New String(If(postcode, "").Where(AddressOf Char.IsDigit).ToArray())

        If Not Integer.TryParse(reiniging, pc) OrElse pc < 1000 OrElse pc > 9999 Then Return Nothing

        ' The checks run in rising order. The 4700–4799 band must stay before the below-8000
        ' check, or it would get 2.
        If pc < 1300 Then Return Nothing            ' Brussel: tweetalig
        If pc < 1500 Then Return 2                  ' Waals-Brabant
        If pc < 4000 Then Return 1                  ' Vlaams-Brabant, Antwerpen, Limburg
        If pc >= 4700 AndAlso pc < 4800 Then Return 4 ' eupen: duits
        If pc < 8000 Then Return 2                  ' Luik, Namen, Henegouwen, Luxemburg
        Return 1                                    ' West- en Oost-Vlaanderen

    End Function

End Module

End Namespace
