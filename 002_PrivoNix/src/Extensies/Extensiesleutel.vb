Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Namespace Extensies
    ''' <summary>
    ''' Hoe de ERP een uitbreidingssleutel begrijpt.
    ''' </summary>
    ''' <remarks>
    ''' Een sleutel is een ondertekend tekstpakketje: de ERP verifieert
    ''' met een openbare sleutel van Taltenix dat de sleutel echt is en
    ''' toegekend aan zijn btw-nummer.
    '''
    ''' Formaat: TALTENIX1-&lt;payload&gt;.&lt;handtekening&gt; (Base64Url). De
    ''' payload bevat, gescheiden door '|': versie, nummer, btw, extensies
    ''' (komma), vervaldatum (of leeg), uitgegeven (yyyyMMdd).
    ''' </remarks>
    Public Class Extensiesleutel

        ''' <summary>Voorvoegsel van een geldige sleutel.</summary>
        Public Const Voorvoegsel As String = "TALTENIX1-"

        ''' <summary>De openbare sleutel van Taltenix (X.509 SubjectPublicKeyInfo, Base64).</summary>
        Public Const OpenbareSleutel As String = "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAEQ3+pmLoiM8H7t3Wi7mn+lW7PHEAnIq7BEZHFSt6NcRC+xGsg3Z+Tk71OzxgQ6rTIWlOw/hIcceZJc0Xzz7VQKA=="

        Public Property Nummer As String = ""
        Public Property Btw As String = ""
        Public Property Extensies As New List(Of String)
        Public Property Tot As Date?
        Public Property Uitgegeven As Date = Date.Today

        ''' <summary>Heeft de sleutel de extensie met deze code?</summary>
        Public Function HeeftExtensie(code As String) As Boolean
            ' The comparison ignores case, because Maak writes codes in upper case while callers
            ' may ask in any case.
            Return Extensies.Any(Function(e) String.Equals(e, code, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Normaliseert een Belgisch btw-nummer (10 cijfers, gevormd "0…").
        '''</summary>
        '''<returns>
        ''' Het nummer in een 10-cijferige vorm, of "" als het geen geldig nummer is.
        '''</returns>
        Public Shared Function NormaliseerBtw(btw As String) As String
            ' Everything but digits is dropped, so "BE 0123.456.789" gives "0123456789". Nine
            ' digits get a leading zero: "123456789" gives "0123456789". Nothing gives "".
            Dim c As String = New String((If(btw, "").ToUpperInvariant.Replace("BE", "")).Where(AddressOf Char.IsDigit).ToArray)
            If c.Length = 9 Then
                c = "0" + c
            End If
            If c.Length <> 10 Then
                Return ""
            End If
            Return c
        End Function

        ''' <summary>Toon een btw-nummer als BE####.###.###.</summary>
        Public Shared Function ToonBtw(ByVal btw As String) As String
            Dim n As String = NormaliseerBtw(btw)
            If n <> "" Then
                ' For example, "0123456789" is shown as "BE0123.456.789". Input that does not
                ' normalize is returned unchanged.
                Return "BE" + n.Substring(0, 4) + "." + n.Substring(4, 3) + "." + n.Substring(7, 3)
            Else
                Return btw
            End If
        End Function

        ''' <summary>
        ''' The field order here is the layout Lees reads by index: version "1", Nummer, Btw,
        ''' extensions, expiry, issue date. Nummer and Btw must not contain '|', and extension codes
        ''' must contain neither '|' nor ','.
        ''' </summary>
        Private Function InhoudTekst() As String
            Return String.Join("|", New String() {
                "1",
                Nummer, Btw,
                String.Join(",", Extensies.Select(Function(e) e.ToUpperInvariant)),
                If(Tot.HasValue, Tot.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture), ""),
                Uitgegeven.ToString("yyyyMMdd", CultureInfo.InvariantCulture)})
        End Function

        ''' <summary>Maak en onderteken een sleutel (Taltenix beheert de geheime sleutel). </summary>
        Public Function Maak(ByVal geheim As ECDsa) As String
            ' The check runs before Btw is overwritten, so the message shows the number as
            ' entered.
            If NormaliseerBtw(Btw) = "" Then
                Throw New ArgumentException($"Geen geldig Belgisch btw-nummer: {Btw}")
            End If

            ' Btw is stored normalized so that Geldig's plain string comparison with the
            ' normalized company number can match.
            Btw = NormaliseerBtw(Btw)
            If Extensies.Count = 0 Then
                Throw New ArgumentException($"Geen extensies gekozen.")
            End If
            If Nummer = "" Then
                ' Four random bytes give eight uppercase hex characters. Maak changes this
                ' instance's Nummer and Btw.
                Nummer = Convert.ToHexString(RandomNumberGenerator.GetBytes(4))
            End If
            Dim payload As Byte() = Encoding.UTF8.GetBytes(InhoudTekst())
            Dim sig As Byte() = geheim.SignData(payload, HashAlgorithmName.SHA256)
            Return Voorvoegsel + Base64Url(payload) + "." + Base64Url(sig)
        End Function

        ''' <summary>
        ''' Leest en controleert een sleutel.
        ''' </summary>
        ''' <returns>
        ''' Nothing als de sleutel niet gelezen kan worden: fout bevat dan waarom.
        ''' </returns>
        ''' <remarks>
        ''' Optioneel kan een andere openbare sleutel (Base64) meegegeven worden.
        ''' </remarks>
        Public Shared Function Lees(ByVal tekst As String, ByRef fout As String, Optional ByVal openbaar As String = Nothing) As Extensiesleutel
            fout = ""
            ' Normaliseer: verwijder alle witruimte.
            Dim schoon As String = New String((If(tekst, "")).Where(Function(c) Not Char.IsWhiteSpace(c)).ToArray())
            If schoon = "" Then
                fout = VertaalFuncties.Vt("Er is geen sleutel ingevuld.") : Return Nothing
            End If
            If schoon.StartsWith(Voorvoegsel, StringComparison.Ordinal) = False Then
                fout = VertaalFuncties.VtF($"Dit is geen extensiesleutel van Taltenix (die begint met {Voorvoegsel}).") : Return Nothing
            End If
            ' The Base64Url alphabet has no '.', so a complete key splits into exactly two parts.
            Dim delen As String() = schoon.Substring(Voorvoegsel.Length).Split("."c)
            If delen.Length <> 2 Then
                fout = VertaalFuncties.Vt("De sleutel is onvolledig: kopieer ze helemaal.") : Return Nothing
            End If
            Dim payload As Byte(), sig As Byte()
            Try
                payload = VanBase64Url(delen(0))
                sig = VanBase64Url(delen(1))
            Catch
                fout = VertaalFuncties.Vt("De sleutel is beschadigd: kopieer ze opnieuw.") : Return Nothing
            End Try
            ' The signature is checked over the raw payload bytes before any field is read, so no
            ' field is used unless it was signed.
            Try
                Using dsa As ECDsa = ECDsa.Create()
                    dsa.ImportSubjectPublicKeyInfo(Convert.FromBase64String(If(openbaar, OpenbareSleutel)), 0)
                    If dsa.VerifyData(payload, sig, HashAlgorithmName.SHA256) = False Then
                        fout = VertaalFuncties.Vt("De sleutel klopt niet (niet ondertekend door Taltenix, of gewijzigd).") : Return Nothing
                    End If
                End Using
            Catch ex As FormatException
                fout = VertaalFuncties.Vt("De ERP kent de openbare sleutel van Taltenix niet.") : Return Nothing
            Catch ex As CryptographicException
                fout = VertaalFuncties.Vt("De sleutel klopt niet: ") & ex.Message : Return Nothing
            End Try
            Dim v As String() = Encoding.UTF8.GetString(payload).Split("|"c)
            ' Fewer than six fields, or any version other than "1", is reported as a key for a
            ' newer version.
            If v.Length < 6 OrElse v(0) <> "1" Then
                fout = VertaalFuncties.Vt("Deze sleutel is voor een nieuwere versie van de ERP: werk de ERP bij.") : Return Nothing
            End If
            Dim s As New Extensiesleutel With {.Nummer = v(1), .Btw = v(2),
                .Extensies = v(3).Split(","c, StringSplitOptions.RemoveEmptyEntries).ToList}
            Dim d As Date
            ' An empty or unreadable expiry date leaves Tot as Nothing, so the key has no expiry.
            If v(4) <> "" AndAlso Date.TryParseExact(v(4), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then s.Tot = d
            ' An unreadable issue date keeps the default of today.
            If Date.TryParseExact(v(5), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then s.Uitgegeven = d
            Return s
        End Function

        ''' <summary>
        ''' Controleert dat deze sleutel passend is voor het bedrijf, en nog
        ''' geldig op vandaag.
        ''' </summary>
        Public Function Geldig(ByVal btwBedrijf As String, ByVal vandaag As Date,
                               ByRef reden As String) As Boolean
            reden = ""
            Dim bedr As String = NormaliseerBtw(btwBedrijf)
            If bedr = "" Then
                reden = VertaalFuncties.Vt("Het btw-nummer van je bedrijf in TALTENIX ontbreekt of is geen Belgisch nummer: vul het in TALTENIX in (Instellingen › Bedrijf).") : Return False
            End If
            If bedr <> Btw Then
                reden = VertaalFuncties.VtF($"Deze sleutel is voor {ToonBtw(Btw)}, niet voor dit bedrijf ({ToonBtw(bedr)}).") : Return False
            End If
            ' The expiry day itself still counts. With Tot 31/12, the key passes on 31/12 and
            ' fails on 1/1. Times of day are ignored.
            If Tot.HasValue AndAlso vandaag.Date > Tot.Value.Date Then
                reden = VertaalFuncties.VtF($"Deze sleutel liep af op {Tot.Value:dd/MM/yyyy}. Vraag een nieuwe aan Taltenix.") : Return False
            End If
            Return True
        End Function

        Private Shared Function Base64Url(b As Byte()) As String
            ' Padding is stripped: 4 bytes become "xxxxxx==" in Base64, which becomes six
            ' characters here.
            Return Convert.ToBase64String(b).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function

        Private Shared Function VanBase64Url(s As String) As Byte()
            Dim p As String = s.Replace("-"c, "+"c).Replace("_"c, "/"c)
            ' Remainder 2 needs "==" and remainder 3 needs "="; remainder 0 needs nothing.
            Select Case p.Length Mod 4
                Case 2 : p += "=="
                Case 3 : p += "="
            End Select
            Return Convert.FromBase64String(p)
        End Function

    End Class
End Namespace
