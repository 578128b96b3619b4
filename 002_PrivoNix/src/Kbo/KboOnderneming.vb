Imports PrivoNix.Relaties

Namespace Kbo
    ''' <summary>
    ''' Een prospect-onderneming uit het KBO-bestand met hun basis-, activiteiten- en
    ''' opvolgingsgegevens.
    ''' </summary>
    Public Class KboOnderneming

        ' ReSharper disable InconsistentNaming
        Public Property Id As Long
        Public Property Nummer As String = ""
        Public Property Naam As String = ""
        Public Property Rechtsvorm As String = ""
        Public Property Rechtspersoon As Boolean
        Public Property Startdatum As Date?
        Public Property Straat As String = ""
        Public Property Postcode As String = ""
        Public ReadOnly Property Provincie As String
            Get
                ' Empty when the postcode maps to no province code; no translation is attempted
                ' then.
                Dim code = KboProvincies.VanPostcode(Postcode)
                Return If(code = "", "", Vt(code))
            End Get
        End Property
        Public Property Gemeente As String = ""
        Public Property Hoofdactiviteit As String = ""
        Public Property Activiteiten As String = ""
        Public Property AantalActiviteiten As Integer
        Public Property Website As String = ""
        Public Property Email As String = ""
        Public Property Telefoon As String = ""
        Public Property RelatieId As Integer
        Public Property RelatieNaam As String = ""
        Public Property RelatieSoort As String = ""
        Public Property Status As String = ""
        Public Property Wie As String = ""
        Public Property OpvolgenOp As Date?
        Public Property LaatsteContact As Date?
        Public Property LaatsteUitkomst As String = ""
        Public Property LaatsteNotitie As String = ""

        Public ReadOnly Property LaatsteContactTekst As String
            Get
                ' Empty without a contact; otherwise day, month and time without a year, then the
                ' outcome, e.g. "05/03 14:30 Gesproken" where the culture's date separator is "/".
                Return If(LaatsteContact Is Nothing, "",
                          LaatsteContact.Value.ToString("dd/MM HH:mm",
                          Globalization.CultureInfo.CurrentCulture) & " " & LaatsteUitkomst)
            End Get
        End Property

        Public ReadOnly Property Adres As String
            Get
                ' Empty parts are dropped so no stray comma appears; postcode and municipality are
                ' trimmed together, so an empty street with "1000" and "Brussel" gives "1000
                ' Brussel".
                Return String.Join(", ", {Straat, (Postcode & " " & Gemeente).Trim()}.Where(Function(x) x <> ""))
            End Get
        End Property

        ''' <summary>Naam van de gekoppelde Taltenix-relatie (leeg indien geen).</summary>
        Public ReadOnly Property InTaltenix As String
            Get
                Return If(RelatieId <> 0, RelatieSoort & ": " & RelatieNaam, "")
            End Get
        End Property

        ''' <summary>Het Belgische BTW-nummer uit het KBO-ondernemingsnummer.</summary>
        Public ReadOnly Property Btw As String
            Get
                ' Padded to ten digits: Id 123456789 gives "BE0123456789".
                Return "BE" & Id.ToString("0000000000", Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>
        ''' Vult een Taltenix-relatie met de gegevens van deze onderneming.
        ''' <paramref name="alsKlant"/> = True voor een prospect (klant), False voor een
        ''' ander type relatie (leverancier, publieke instantie, ...).
        ''' </summary>
        Public Sub VulRelatie(f As RelatieFiche, alsKlant As Boolean, Optional btwCodes As IEnumerable(Of BtwCodeKeuze) = Nothing)
            f.Naam = Naam
            f.IsKlant = alsKlant
            f.IsAndere = Not alsKlant
            f.Straat = Straat
            f.Postcode = Postcode
            f.Gemeente = Gemeente
            f.Btw = Btw
            ' Keeps the fiche's current language when the postcode is unreadable or out of range.
            f.Taal = TaalVoorPostcode(Postcode, f.Taal)
            f.Email = Email
            f.Website = Website
            f.Telefoon1 = Telefoon
            ' De BTW-code volgt uit het BTW-type en het land.
            Dim percentage = RelatieRegels.VastPercentage(f.BtwType)
            If percentage IsNot Nothing AndAlso btwCodes IsNot Nothing Then
                ' Materialised once because the list is searched up to twice.
                Dim codes = btwCodes.ToList
                ' A code for the same country wins; otherwise any code with that rate is taken.
                ' The 0.001 tolerance absorbs rounding in stored percentages.
                Dim gekozen = codes.FirstOrDefault(Function(x) x.Land = f.Land AndAlso
                        Math.Abs(x.Percentage - percentage.Value) < 0.001)
                If gekozen Is Nothing Then
                    gekozen = codes.FirstOrDefault(Function(x) Math.Abs(x.Percentage - percentage.Value) < 0.001)
                End If
                ' BtwCode stays unchanged when no rate applies, no codes are given or nothing
                ' matches.
                If gekozen IsNot Nothing Then f.BtwCode = gekozen.Waarde
            End If
        End Sub

        ''' <summary>
        ''' De compacte taal (1=Nederlands; 2=Frans; 4=Duits) op grond van de postcode
        ''' van de hoofdzetel: Brussel en Wallonië Frans, Duitstalige gemeenschap
        ''' Duits, Vlaanderen en de rest Nederlands.
        ''' </summary>
        Public Shared Function TaalVoorPostcode(postcode As String, standaard As Integer) As Integer
            Dim p As Integer
            ' Nothing counts as empty and surrounding spaces are allowed; non-numeric text or
            ' values outside 1000-9999 return the given default.
            If Not Integer.TryParse(If(postcode, "").Trim(), p) OrElse p < 1000 OrElse p > 9999 Then Return standaard
            ' Checked before the French range because 4700-4799 lies inside 4000-7999: 4750 gives
            ' 4, 4000 gives 2, 1500 and 8000 give 1.
            If p >= 4700 AndAlso p <= 4799 Then Return 4
            If p < 1500 OrElse (p >= 4000 AndAlso p < 8000) Then Return 2
            Return 1
        End Function

        ''' <summary>Het ondernemingsnummer in de notatie 0000.000.000.</summary>
        Public Shared Function NummerVan(id As Long) As String
            ' E.g. 403170701 becomes "0403170701" and then "0403.170.701".
            Dim volledig = id.ToString("0000000000", Globalization.CultureInfo.InvariantCulture)
            Return volledig.Substring(0, 4) & "." & volledig.Substring(4, 3) & "." & volledig.Substring(7, 3)
        End Function
        ' ReSharper restore InconsistentNaming
    End Class
End Namespace
