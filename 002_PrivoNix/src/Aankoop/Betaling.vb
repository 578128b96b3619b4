Namespace Aankoop
''' <summary>
''' Een gegenereerd betaalbestand.
''' </summary>
Public Class BetaalbestandResultaat
    Public Property Id As Integer
    Public Property Bestandsnaam As String = ""
    Public Property Inhoud As Byte()
    Public Property Overschrijvingen As New List(Of Overschrijving)
    Public Property Totaal As Decimal
    Public Property Overgeslagen As New List(Of String)
    Public Property Fout As String = ""
End Class

''' <summary>
''' Een betaalbestand in het overzicht, 'kort' — zonder de inhoud, enkel om de pagina op te bouwen.
''' </summary>
Public Class BetaalbestandKort
    Public Property Id As Integer
    Public Property Gemaakt As Date
    Public Property Door As String = ""
    Public Property Rekening As String = ""
    Public Property Uitvoeringsdatum As Date
    Public Property Aantal As Integer
    Public Property Totaal As Double
    Public Property Bestandsnaam As String = ""
    Public Property Betaald As Boolean
    Public ReadOnly Property Toestand As String
        Get
            ' The state depends on Betaald alone.
            If Not Me.Betaald Then Return "Bij de bank" Else Return "Betaald"
        End Get
    End Property
End Class

''' <summary>
''' <para>Een betaalbestand met overschrijvingen (SEPA, pain.001) voor de te betalen aankoopposten.</para>
''' <para>Hier zijn vooral de rekeningnummers in het spel: garanderen dat die in orde zijn.</para>
''' <para>En dan de 'xml'-tekst voor het bestand.</para>
''' </summary>
Public NotInheritable Class Betaalbestand

    ' De xml-schema's (of versies) die we aankunnen
    Public Const Versie09 As String = "pain.001.001.09"
    Public Const Versie03 As String = "pain.001.001.03"

    ''' <summary>
    ''' Only Shared members, so there are no instances.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "IBAN en lid"

    ''' <summary> IBAN zeker gemaakt: enkel hoofdletters en cijfers, zonder spaties e.d. </summary>
    Public Shared Function NormaalIban(ByVal iban As String) As String
        ' Null gives "". Non-ASCII letters survive here; IbanGeldig rejects them later.
        Dim s = New String((If(iban, "")).Where(AddressOf Char.IsLetterOrDigit).ToArray())
        Return s.ToUpperInvariant()
    End Function

    ''' <summary> IBAN weergeven tegen de straat: in groepjes van 4 </summary>
    Public Shared Function IbanOpmaak(ByVal iban As String) As String
        Dim s = NormaalIban(iban)
        Dim b As New Text.StringBuilder
        For i = 0 To s.Length - 1
            ' A 16-character IBAN becomes four groups of four.
            If i > 0 AndAlso i Mod 4 = 0 Then b.Append(" "c)
            b.Append(s(i))
        Next
        Return b.ToString()
    End Function

    ''' <summary>
    ''' <para>Is die IBAN geldig, cfr. de regels (kort):</para>
    ''' <list type="bullet">
    ''' <item>minimum 15, maximum 34 karakters (en de juiste lengte voor BE, NL, FR, DE en LU)</item> 
    ''' <item>beginnen met een landcode (2 letters) en 2 controlecijfers</item>
    ''' <item>verder voldoen we aan de mod-97-norm — toets checkdigits: voorloper naar achter, letters 'vertaald', rest is 1</item>
    ''' </list>
    ''' </summary>
    Public Shared Function IbanGeldig(ByVal iban As String) As Boolean
        Dim s = NormaalIban(iban)
        ' OrElse stops at the length check, so s(0) to s(3) are only read when there are at least
        ' 15 characters.
        If s.Length < 15 OrElse s.Length > 34 OrElse Not Char.IsLetter(s(0)) OrElse Not Char.IsLetter(s(1)) OrElse Not Char.IsDigit(s(2)) OrElse Not Char.IsDigit(s(3)) Then Return False
        ' Exact lengths are enforced only for these five countries; others only need 15 to 34.
        If s.StartsWith("BE") AndAlso s.Length <> 16 Then
            Return False
        ElseIf s.StartsWith("NL") AndAlso s.Length <> 18 Then
            Return False
        ElseIf s.StartsWith("FR") AndAlso s.Length <> 27 Then
            Return False
        ElseIf s.StartsWith("DE") AndAlso s.Length <> 22 Then
            Return False
        ElseIf s.StartsWith("LU") AndAlso s.Length <> 20 Then
            Return False
        End If

        ' regel: toets IBAN
        Dim v = s.Substring(4) & s.Substring(0, 4)
        Dim t = 0
        For Each ch In v
            Dim n As Integer
            If Char.IsDigit(ch) Then
                ' A digit adds one decimal place, hence the factor 10.
                n = AscW(ch) - AscW("0"c)
                t = (t * 10 + n) Mod 97
            ElseIf ch >= "A"c AndAlso ch <= "Z"c Then
                n = AscW(ch) - AscW("A"c) + 10
                t = (t * 100 + n) Mod 97
            Else
                Return False
            End If
        Next
        ' A valid IBAN leaves remainder 1 under mod 97.
        Return t = 1
    End Function

    ''' <summary>
    ''' Sleutel waaronder de BIC bij een IBAN opgezocht wordt.
    ''' </summary>
    Public Shared Function BicSleutel(ByVal iban As String) As String
        Dim s = NormaalIban(iban)
        ' Empty input gives an empty key.
        If s <> "" Then Return "PrivoNix\Bic\" & s
        Return ""
    End Function

    ''' <summary> Heel basic: leeg, of 8 of 11 karakters, eerste 6 letters </summary>
    Public Shared Function BicGeldig(ByVal bic As String) As Boolean
        ' Spaces are stripped and letters upper-cased like an IBAN. Empty counts as valid and
        ' means unknown.
        Dim s = NormaalIban(bic)
        Return s = "" OrElse ((s.Length = 8 OrElse s.Length = 11) AndAlso s.Substring(0, 6).All(AddressOf Char.IsLetter))
    End Function

    ''' <summary>
    ''' Gestructureerde mededeling: de 12 cijfers als de controle (mod 97) klopt, anders leeg.
    ''' </summary>
    Public Shared Function OgmCijfers(ByVal tekst As String) As String
        Dim s = New String((If(tekst, "")).Where(AddressOf Char.IsDigit).ToArray())
        If s.Length <> 12 Then Return ""
        ' The length check above guarantees exactly 10 digits here, so Long.Parse cannot fail.
        ' Remainder 0 counts as 97. Example: 1234567890 mod 97 = 2, so 123456789002 passes.
        Dim teller = CInt(Long.Parse(s.Substring(0, 10), Globalization.CultureInfo.InvariantCulture) Mod 97L)
        If teller = 0 Then teller = 97
        If teller <> Integer.Parse(s.Substring(10), Globalization.CultureInfo.InvariantCulture) Then Return ""
        Return s
    End Function

#End Region

#Region "overschrijvingen"

    ''' <summary> 
    ''' <para>Van de te betalen postjes naar overschrijvingen per leverancier bouwen,
    ''' waarbij aankooppostjes al dan niet verrekend worden met -posten (anders per post apart).
    ''' </para>
    ''' <para>Wat eventueel niet meegenomen wordt, met reden in <paramref name="overgeslagen"/>.</para>
    ''' </summary>
    ''' <param name="overgeslagen">Lijst waarin de overgeslagen posten met hun reden komen.</param>
    Public Shared Function Overschrijvingen(ByVal posten As IEnumerable(Of TeBetalen), ByVal verrekenen As Boolean, ByVal overgeslagen As List(Of String)) As List(Of Overschrijving)
        Dim lijst As New List(Of Overschrijving)
        ' One group per supplier id, ordered by the name on the first post. IBAN and BIC come from
        ' that first post only.
        For Each leverancier In posten.GroupBy(Function(p) p.LeverancierId).OrderBy(Function(x) x.First.Leverancier)
            ' waarden: die zijn hier allemaal gelijk
            Dim lev = leverancier.First
            Dim iban = NormaalIban(lev.Iban)
            If Not IbanGeldig(iban) Then
                ' Shows the raw input when the normalized IBAN is not empty, with all journal
                ' numbers of the supplier.
                overgeslagen.Add($"{lev.Leverancier}: geen geldige IBAN ({If(iban = "", "leeg", lev.Iban)}) — {String.Join(", ", leverancier.Select(Function(p) p.Journaal))}")
                Continue For
            End If
            Dim bic = NormaalIban(lev.Bic)
            ' An unusable BIC is dropped rather than skipping the supplier; the transfer then has
            ' no CdtrAgt.
            If Not BicGeldig(bic) Then bic = ""

            ' de -posten hier
            Dim minnen = leverancier.Any(Function(p) p.Soort = 2)

            ' verrekenen: +posten - -posten
            If verrekenen AndAlso minnen Then
                ' Each post is rounded to cents before summing, so the total is a sum of cent
                ' amounts.
                Dim verrekend = leverancier.Sum(Function(p) Rond(p.Teken))
                ' verrekend?
                If verrekend <= 0 Then
                    overgeslagen.Add($"{lev.Leverancier}: de creditnota's zijn groter dan de facturen ({verrekend.ToString("0.00", Globalization.CultureInfo.InvariantCulture)}) — niets te betalen")
                    Continue For
                End If
                ' Offsetting always gives free text without a structured reference, so Xml writes
                ' Ustrd. Posts are sorted by Soort then date, and credit notes are prefixed "CN ".
                Dim mededeling As String = String.Join(", ", leverancier.OrderBy(Function(p) p.Soort).ThenBy(Function(p) p.Datum).Select(Function(p) If(p.Soort = 2, "CN ", "") & If(p.Factuurnummer <> "", p.Factuurnummer, p.Journaal)))
                lijst.Add(New Overschrijving With {
                    .Leverancier = lev.Leverancier,
                    .Iban = iban,
                    .Bic = bic,
                    .Bedrag = verrekend,
                    .Mededeling = Knip("Fact. " & mededeling, 140),
                    .AankoopIds = leverancier.Select(Function(p) p.Id).ToList()
                })
                ' per post — de -posten worden niet betaald
            Else
                For Each post In leverancier.OrderBy(Function(x) x.Datum)
                    If post.Soort = 2 Then
                        overgeslagen.Add($"{post.Leverancier}: creditnota {post.Journaal} betaal je niet (zet 'verrekenen' aan om ze af te trekken)")
                        Continue For
                    End If
                    Dim bedrag = Rond(post.Bedrag)
                    ' Zero or negative amounts after rounding are reported, not paid.
                    If bedrag <= 0 Then
                        overgeslagen.Add($"{post.Leverancier}: {post.Journaal} heeft geen bedrag")
                        Continue For
                    End If
                    ' Empty when the digits fail the mod-97 check; the post then gets a free-text
                    ' message.
                    Dim ogm = OgmCijfers(post.Ogm)
                    lijst.Add(New Overschrijving With {
                        .Leverancier = post.Leverancier,
                        .Iban = iban,
                        .Bic = bic,
                        .Bedrag = bedrag,
                        .Ogm = ogm,
                        .Mededeling = If(ogm <> "", "", Knip("Factuur " & If(post.Factuurnummer <> "", post.Factuurnummer, post.Journaal), 140)),
                        .AankoopIds = {post.Id}.ToList()
                    })
                Next
            End If
        Next

        Return lijst
    End Function

    ''' <summary>
    ''' De xml-inhoud van het betaalbestand voor de bank (pain.001, versie 03 of 09).
    ''' </summary>
    Public Shared Function Xml(ByVal overschrijvingen As IList(Of Overschrijving), ByVal opties As BetaalbestandOpties, ByVal betaler As String, ByVal berichtId As String, ByVal gemaakt As Date) As Byte()
        ' Versies: versie welke gekozen is
        Dim v09 = opties.Versie <> Versie03
        Dim ns = "urn:iso:std:iso:20022:tech:xsd:" & If(v09, Versie09, Versie03)
        Dim nf = Globalization.CultureInfo.InvariantCulture
        ' The amounts are already in cents, so CtrlSum equals the sum of the written InstdAmt
        ' values.
        Dim totaal = overschrijvingen.Sum(Function(o) o.Bedrag)

        Dim teller As Integer = 0
        For Each o In overschrijvingen
            teller += 1
            ' This sets EindeTotEinde on the caller's own objects, numbered from 1 in list order,
            ' e.g. "B1-3" for the third.
            o.EindeTotEinde = Knip($"{berichtId}-{teller}", 35) ' in elk geval uniek
        Next

        ' UTF8Encoding(False) writes no byte-order mark.
        Dim gegevens = New System.Xml.XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False), .Indent = True}

        Dim uitvoering As Byte()
        Using geheugen As IO.MemoryStream = New IO.MemoryStream()
            Using schrijver As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(geheugen, gegevens)
                schrijver.WriteStartDocument()

                schrijver.WriteStartElement("Document", ns)
                schrijver.WriteStartElement("CstmrCdtTrfInitn", ns)

                ' groepshoofd: 1 keer voor alles
                schrijver.WriteStartElement("GrpHdr", ns)
                schrijver.WriteElementString("MsgId", ns, Knip(berichtId, 35))
                schrijver.WriteElementString("CreDtTm", ns, gemaakt.ToString("yyyy-MM-ddTHH:mm:ss", nf))
                schrijver.WriteElementString("NbOfTxs", ns, overschrijvingen.Count.ToString(nf))
                schrijver.WriteElementString("CtrlSum", ns, totaal.ToString("0.00", nf))
                schrijver.WriteStartElement("InitgPty", ns)
                schrijver.WriteElementString("Nm", ns, Knip(Latijn(betaler), 70))
                schrijver.WriteEndElement()

                schrijver.WriteEndElement()

                ' PmtInf = 'groep' overschrijvingen met dezelfde rekening en uitvoeringsdatum
                schrijver.WriteStartElement("PmtInf", ns)

                ' There is only one PmtInf, so its NbOfTxs and CtrlSum repeat the group header's.
                schrijver.WriteElementString("PmtInfId", ns, Knip(berichtId & "-1", 35))
                schrijver.WriteElementString("PmtMtd", ns, "TRF") ' overschrijving
                schrijver.WriteElementString("BtchBookg", ns, "false") ' elke overschrijving apart boeken
                schrijver.WriteElementString("NbOfTxs", ns, overschrijvingen.Count.ToString(nf))
                schrijver.WriteElementString("CtrlSum", ns, totaal.ToString("0.00", nf))

                schrijver.WriteStartElement("PmtTpInf", ns)
                schrijver.WriteStartElement("SvcLvl", ns)
                schrijver.WriteElementString("Cd", ns, "SEPA")
                schrijver.WriteEndElement()
                schrijver.WriteEndElement()

                ' de uitvoeringsdatum mag niet in het verleden liggen; versie 09 zet ze in een Dt-element
                Dim uitvoeringsdatum As Date = If(opties.Uitvoeringsdatum < Date.Today, Date.Today, opties.Uitvoeringsdatum)
                Dim gevraagd As String = uitvoeringsdatum.ToString("yyyy-MM-dd", nf)
                If v09 Then
                    schrijver.WriteStartElement("ReqdExctnDt", ns)
                    schrijver.WriteElementString("Dt", ns, gevraagd)
                    schrijver.WriteEndElement()
                Else
                    schrijver.WriteElementString("ReqdExctnDt", ns, gevraagd)
                End If

                ' onze naam, rekening en bank
                schrijver.WriteStartElement("Dbtr", ns)
                schrijver.WriteElementString("Nm", ns, Knip(Latijn(betaler), 70))
                schrijver.WriteEndElement()
                schrijver.WriteStartElement("DbtrAcct", ns)
                schrijver.WriteStartElement("Id", ns)
                schrijver.WriteElementString("IBAN", ns, NormaalIban(opties.Rekening.Iban))
                schrijver.WriteEndElement()
                schrijver.WriteEndElement()
                Agent(schrijver, ns, "DbtrAgt", NormaalIban(opties.Rekening.Bic), v09)

                schrijver.WriteElementString("ChrgBr", ns, "SLEV")

                ' één blok per overschrijving
                For Each o In overschrijvingen
                    schrijver.WriteStartElement("CdtTrfTxInf", ns)
                    schrijver.WriteStartElement("PmtId", ns)
                    schrijver.WriteElementString("EndToEndId", ns, o.EindeTotEinde)
                    schrijver.WriteEndElement()
                    schrijver.WriteStartElement("Amt", ns)
                    schrijver.WriteStartElement("InstdAmt", ns)
                    schrijver.WriteAttributeString("Ccy", "EUR") ' boekhouding en bestand: euro
                    schrijver.WriteString(o.Bedrag.ToString("0.00", nf))
                    schrijver.WriteEndElement()
                    schrijver.WriteEndElement()
                    If o.Bic <> "" Then
                        ' bank van de leverancier, enkel als de BIC gekend is
                        Agent(schrijver, ns, "CdtrAgt", o.Bic, v09)
                    End If
                    schrijver.WriteStartElement("Cdtr", ns)
                    schrijver.WriteElementString("Nm", ns, Knip(Latijn(o.Leverancier), 70))
                    schrijver.WriteEndElement()
                    schrijver.WriteStartElement("CdtrAcct", ns)
                    schrijver.WriteStartElement("Id", ns)
                    schrijver.WriteElementString("IBAN", ns, o.Iban)
                    schrijver.WriteEndElement()
                    schrijver.WriteEndElement()
                    ' invullen met mededeling
                    schrijver.WriteStartElement("RmtInf", ns)
                    If o.Ogm <> "" Then
                        schrijver.WriteStartElement("Strd", ns)
                        schrijver.WriteStartElement("CdtrRefInf", ns)
                        schrijver.WriteStartElement("Tp", ns)
                        schrijver.WriteStartElement("CdOrPrtry", ns)
                        ' gestructureerde mededeling
                        schrijver.WriteElementString("Cd", ns, "SCOR")
                        schrijver.WriteEndElement()
                        schrijver.WriteElementString("Issr", ns, "BBA")
                        schrijver.WriteEndElement()
                        schrijver.WriteElementString("Ref", ns, o.Ogm)
                        schrijver.WriteEndElement()
                        schrijver.WriteEndElement()
                    Else
                        ' vrije mededeling
                        schrijver.WriteElementString("Ustrd", ns, Knip(Latijn(o.Mededeling), 140))
                    End If
                    schrijver.WriteEndElement()
                    schrijver.WriteEndElement()
                Next

                schrijver.WriteEndElement() ' PmtInf
                schrijver.WriteEndElement() ' CstmrCdtTrfInitn
                schrijver.WriteEndElement() ' Document

                schrijver.WriteEndDocument()
            End Using
            ' The bytes are read only after the writer's Using has ended, so everything it
            ' buffered has been flushed into the stream.
            uitvoering = geheugen.ToArray()
        End Using
        Return uitvoering
    End Function

    ''' <summary>
    ''' Version 09 names the element BICFI, version 03 BIC. Without a BIC, Othr/Id NOTPROVIDED is
    ''' written. The debtor agent is always written this way; the creditor agent only when a BIC is
    ''' known.
    ''' </summary>
    Private Shared Sub Agent(ByVal w As System.Xml.XmlWriter, ByVal ns As String, ByVal naam As String, ByVal bic As String, ByVal v09 As Boolean)
        w.WriteStartElement(naam, ns)
        w.WriteStartElement("FinInstnId", ns)
        If bic <> "" Then
            w.WriteElementString(If(v09, "BICFI", "BIC"), ns, bic)
        Else
            w.WriteStartElement("Othr", ns)
            w.WriteElementString("Id", ns, "NOTPROVIDED")
            w.WriteEndElement()
        End If
        w.WriteEndElement()
        w.WriteEndElement()
    End Sub

    ''' <summary>
    ''' <para>Van een exact bedrag naar euro en cent: eerst op 4 decimalen, 
    ''' dan half naar boven, weg van nul.</para>
    ''' </summary>
    Public Shared Function Rond(ByVal x As Double) As Decimal
        ' Math.Round on a Decimal rounds half to even at 4 decimals, which removes double noise.
        ' Floor(x*100 + 0.5) then rounds half up on the absolute value, and the sign is restored
        ' afterwards, so halves go away from zero. Example: 2.675 gives 2.6750, then 267.5 + 0.5 =
        ' 268, so 2.68; -2.675 gives -2.68.
        Dim z = Math.Floor(Math.Round(CDec(Math.Abs(x)), 4) * 100D + 0.5D) / 100D
        If x < 0 Then z = -z
        Return z
    End Function

    Private Shared Function Knip(ByVal s As String, ByVal max As Integer) As String
        ' Null gives "". Trimming happens before cutting, so leading spaces do not use up the
        ' limit.
        Dim t = (If(s, "")).Trim()
        Return If(t.Length <= max, t, t.Substring(0, max))
    End Function

    ''' <summary>
    ''' <para>De tekst in Latijnse letters zonder accenten, zoals banken die aanvaarden.</para>
    ''' <para>&amp; wordt +, andere tekens een spatie; dubbele spaties vallen weg.</para>
    ''' </summary>
    Public Shared Function Latijn(ByVal s As String) As String
        ' FormD splits é into e plus a non-spacing accent, which is then dropped. Characters that
        ' do not decompose to a-z become a space. Example: "Café & Zn" gives "Cafe + Zn".
        Dim t = (If(s, "")).Normalize(Text.NormalizationForm.FormD) ' uit elkaar halen: teken + accent
        Dim b = New Text.StringBuilder()
        For Each ch In t
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) = Globalization.UnicodeCategory.NonSpacingMark Then Continue For
            If (ch >= "a"c AndAlso ch <= "z"c) OrElse (ch >= "A"c AndAlso ch <= "Z"c) OrElse (ch >= "0"c AndAlso ch <= "9"c) OrElse "/-?:().,'+ ".Contains(ch) Then
                b.Append(ch)
            ElseIf ch = "&"c Then
                b.Append("+")
            Else
                b.Append(" "c)
            End If
        Next
        ' Runs of spaces collapse to one. Callers cut with Knip after this, so the limit applies
        ' to the cleaned text.
        Return System.Text.RegularExpressions.Regex.Replace(b.ToString(), " {2,}", " ").Trim()
    End Function

#End Region

End Class
End Namespace
