' Wraps one DocumentLijn as an editable grid row. It exposes the line's fields as display strings,
' parses typed text back into the line, and reports changes through PropertyChanged (via Meld) and
' Gewijzigd. Edits are silently ignored once the line is posted (IsDoorgeboekt); quantity is also
' locked when stock is written off or reserved. Typed text is cached in _getypt so a cell keeps
' showing exactly what the user entered while it still equals the stored value; EindeBewerken
' drops the cache. Prices are held as a gross Standaardprijs plus Korting, and the net
' Eenheidsprijs is always derived through Netto.
Imports System.ComponentModel
Imports System.Globalization
Imports PrivoNix.Documenten

''' <summary>
''' verpakking om een documentlijn is oplijsting van lijnen te steunen
''' </summary>
Public Class LijnRij
    Implements INotifyPropertyChanged
    Public ReadOnly Property Lijn As DocumentLijn
    Public Property Prijsbron As String = ""

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised after accepted edits to quantity, price, discount or VAT, and by Ververs.
    ''' Omschrijving, Leverancier and Artikelgroep only raise PropertyChanged.
    ''' </summary>
    Public Event Gewijzigd()

    ''' <summary>
    ''' balle van al de velden ingegeven in de documentlijn
    ''' </summary>
    Private ReadOnly _getypt As New Generic.Dictionary(Of String, String)

    Public Sub New(lijn As DocumentLijn)
        _Lijn = lijn
    End Sub

    Public ReadOnly Property Artikelcode As String
        Get
            If Not Lijn.IsTekstlijn Then
                ' The pencil mark flags an hour line that has a note, which Uitleg then shows.
                Return Lijn.Artikelcode &
                    If(Lijn.IsUren AndAlso Lijn.Toelichting <> "", "  ✎", "")
            End If
            Return ""
        End Get
    End Property

    Public Property Omschrijving As String
        Get
            Return Lijn.Omschrijving
        End Get
        Set(value As String)
            ' A posted line keeps its description. Nothing is stored as an empty string.
            If Not Lijn.IsDoorgeboekt Then
                Lijn.Omschrijving = If(value, "")
                Meld("Omschrijving")
            End If
        End Set
    End Property

    Public Property Aantal As String
        Get
            If IsTekstlijn Then
                Return ""
            End If
            ' Shows the raw typed text, such as "1,50" instead of "1,5", only while it still
            ' parses to the stored quantity.
            Dim g = Getypt("Aantal", Lijn.Aantal)
            If g IsNot Nothing Then
                Return g
            End If
            Return Lijn.Aantal.ToString("0.###", CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Dim a As Double
            ' Any failed condition or unparseable text leaves the line untouched without an error.
            ' Totaal is notified too because it depends on the quantity.
            If Not Lijn.IsDoorgeboekt AndAlso
                Not Lijn.IsAfgeboekt AndAlso
                Not Lijn.IsGereserveerd AndAlso
                LeesGetal(value, a) Then
                _getypt("Aantal") = value
                Lijn.Aantal = a
                Meld("Aantal")
                Meld("Totaal")
                RaiseEvent Gewijzigd()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses a 1e-7 tolerance. When the value was changed elsewhere, for example by PasPrijsAan, the
    ''' stale text is removed so the getter falls back to formatting. "%" is stripped so cached
    ''' discount text like "10%" still compares.
    ''' </summary>
    Private Function Getypt(naam As String, waarde As Double) As String
        Dim t As String = Nothing
        Dim g As Double
        If Not _getypt.TryGetValue(naam, t) Then
            Return Nothing
        End If
        If LeesGetal(If(t, "").Replace("%", ""), g) AndAlso Math.Abs(g - waarde) < 0.0000001 Then
            Return t
        End If
        _getypt.Remove(naam)
        Return Nothing
    End Function

    ''' <summary>
    ''' Meant for when cell editing ends. It notifies only when something was cached, so the
    ''' formatted values reappear.
    ''' </summary>
    Public Sub EindeBewerken()
        If _getypt.Count <> 0 Then
            _getypt.Clear()
            Meld("Aantal")
            Meld("Prijs")
            Meld("Korting")
        End If
    End Sub

    Public ReadOnly Property Eenheid As String
        Get
            Return Lijn.Eenheid
        End Get
    End Property

    Public Property Prijs As String
        Get
            If IsTekstlijn Then
                Return ""
            End If
            ' The price column shows the gross price, not the net Eenheidsprijs.
            Dim g = Getypt("Prijs", Brutoprijs)
            If g IsNot Nothing Then
                Return g
            End If
            Return Brutoprijs.ToString(
        "#,##0.00##", CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Dim bruto As Double
            ' Typed text is taken as gross and the existing discount is reapplied. For example,
            ' 100 with Korting 10 stores Standaardprijs 100 and Eenheidsprijs 90.
            If Not Lijn.IsDoorgeboekt AndAlso LeesGetal(value, bruto) Then
                _getypt("Prijs") = value
                Lijn.Standaardprijs = bruto
                Lijn.Eenheidsprijs = Netto(bruto, Lijn.Korting)
                Prijsbron = "zelf ingegeven"
                Meld("Prijs")
                Meld("Totaal")
                Meld("Prijsbron")
                RaiseEvent Gewijzigd()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Without a discount, or with no Standaardprijs set, net and gross coincide, so Eenheidsprijs
    ''' is used.
    ''' </summary>
    Public ReadOnly Property Brutoprijs As Double
        Get
            If Lijn.Korting = 0 OrElse Lijn.Standaardprijs = 0 Then
                Return Lijn.Eenheidsprijs
            End If
            Return Lijn.Standaardprijs
        End Get
    End Property
    Public Shared Function Netto(bruto As Double, kortingPct As Double) As Double
        ' Rounds to 4 decimals, midpoint away from zero. For example, 19.99 with 15 gives 16.9915.
        Return Math.Round(bruto * (1.0 - kortingPct / 100), 4, MidpointRounding.AwayFromZero)
    End Function

    Public Property Korting As String
        Get
            ' Hour lines and text lines never show a discount, and a zero discount shows as empty.
            If IsTekstlijn OrElse Lijn.IsUren Then
                Return ""
            End If
            Dim g = Getypt("Korting", Lijn.Korting)
            If g IsNot Nothing Then
                Return g
            End If
            If Lijn.Korting = 0 Then
                Return ""
            End If
            Return Lijn.Korting.ToString(
            "0.##", CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Dim g As Double
            If Not (Lijn.IsDoorgeboekt OrElse Lijn.IsUren OrElse IsTekstlijn) Then
                'lege waarde is zelfde als 0
                If String.IsNullOrWhiteSpace(value) Then
                    g = 0
                ElseIf Not LeesGetal(value.Replace("%", ""), g) Then
                    ' Unparseable text changes nothing, including the cache.
                    Exit Property
                End If
                ' The text is cached before ZetKorting so the cell keeps e.g. "10%" after its
                ' notifications.
                _getypt("Korting") = value
                ZetKorting(g)
            End If
        End Set
    End Property
    Public Sub ZetKorting(k As Double)
        If Not (Lijn.IsDoorgeboekt OrElse Lijn.IsUren OrElse IsTekstlijn) Then
            ' Clamped to -100..100, so 150 becomes 100 and a net price of 0. A negative discount
            ' raises the price.
            k = Math.Max(-100, Math.Min(100, k))
            ' Gross must be read before Korting changes, because Brutoprijs depends on it. For
            ' example, Eenheidsprijs 50 with Korting 0 and then 20 stores Standaardprijs 50 and
            ' Eenheidsprijs 40.
            Dim b = Brutoprijs
            Lijn.Standaardprijs = b
            Lijn.Korting = k
            Lijn.Eenheidsprijs = Netto(b, k)
            Meld("Korting")
            Meld("Prijs")
            Meld("Totaal")
            RaiseEvent Gewijzigd()
        End If
    End Sub

    Public Sub PasPrijsAan(pct As Double)
        If Not (Lijn.IsDoorgeboekt OrElse IsTekstlijn) Then
            ' Scales the gross price and keeps the discount. Gross 40 with pct 5 gives 42, which
            ' is 37.8 net at Korting 10. Unlike ZetKorting, hour lines are allowed.
            Dim bruto = Math.Round(Brutoprijs * (1.0 + pct / 100), 4, MidpointRounding.AwayFromZero)
            Lijn.Standaardprijs = bruto
            Lijn.Eenheidsprijs = Netto(bruto, Lijn.Korting)
            Prijsbron = $"aangepast met {pct:0.##} %"
            Meld("Prijs")
            Meld("Totaal")
            Meld("Prijsbron")
            RaiseEvent Gewijzigd()
        End If
    End Sub
    Public Property BtwCode As Integer
        Get
            Return Lijn.BtwCode
        End Get
        Set(value As Integer)
            ' Notifies only on an actual change.
            If Not Lijn.IsDoorgeboekt AndAlso value <> Lijn.BtwCode Then
                Lijn.BtwCode = value
                Meld("BtwCode")
                RaiseEvent Gewijzigd()
            End If
        End Set
    End Property

    Public Property BtwType As Integer
        Get
            Return Lijn.BtwType
        End Get
        Set(value As Integer)
            If Not Lijn.IsDoorgeboekt AndAlso value <> Lijn.BtwType Then
                Lijn.BtwType = value
                Meld("BtwType")
                RaiseEvent Gewijzigd()
            End If
        End Set
    End Property

    Public Sub ZetAantal(d As Double)
        If Not IsTekstlijn Then
            ' Goes through the Aantal setter so the same locks, parsing and caching apply. The
            ' culture-formatted text parses back via LeesGetal.
            Aantal = d.ToString(CultureInfo.CurrentCulture)
        End If
    End Sub

    Public ReadOnly Property Totaal As Double
        Get
            Return Documenten.Rekenen.Lijntotaal(Lijn)
        End Get
    End Property

    Public ReadOnly Property TotaalTekst As String
        Get
            If IsTekstlijn Then
                Return ""
            End If
            ' Uses three format sections: positive, negative with a minus sign, and zero shown as
            ' "€ 0".
            Return String.Format(CultureInfo.CurrentCulture,
                             "{0:€ #,##0.00;−€ #,##0.00;€ 0}", Totaal)
        End Get
    End Property

    Public ReadOnly Property Info As String
        Get
            ' Posting outranks write-off, and write-off outranks reservation.
            If Lijn.IsDoorgeboekt Then
                Return "gefactureerd"
            ElseIf Lijn.IsAfgeboekt Then
                Return "voorraad afgeboekt"
            ElseIf Lijn.IsGereserveerd Then
                Return "gereserveerd, wacht op picken"
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Aanvulling As String
        Get
            Return Lijn.Aanvulling
        End Get
    End Property

    Public ReadOnly Property KanVerwijderen As Boolean
        Get
            Return Not Lijn.IsDoorgeboekt
        End Get
    End Property

    ''' <summary>
    ''' leest alle formaten
    ''' </summary>
    Public Shared Function LeesGetal(tekst As String, ByRef getal As Double) As Boolean
        ' Spaces and euro signs are dropped. The last comma or dot is the decimal separator, and
        ' earlier ones are removed as thousands separators: "1.234,5" and "1,234.5" both become
        ' 1234.5. "1.234" reads as 1.234. Empty text returns False.
        Dim t = (If(tekst, "").Trim.Replace(" ", "").Replace("€", ""))
        If t = "" Then
            Return False
        Else
            Dim pKomma = Math.Max(t.LastIndexOf(","c), t.LastIndexOf("."c))
            If pKomma >= 0 Then
                t = t.Substring(0, pKomma).Replace(".", "").Replace(",", "") _
                    & "." & t.Substring(pKomma + 1)
            End If
            Return Double.TryParse(t, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, getal)
        End If
    End Function

    Public Sub VerversSpoor()
        Meld("Spoor")
    End Sub

    Public ReadOnly Property Spoor As String
        Get
            Return Lijn.Spoor
        End Get
    End Property

    Private Sub Meld(naam As String)
        ' Meld(Nothing) produces a null property name, which bindings treat as all properties
        ' changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(naam))
        ' The display texts derived from the total must refresh with it.
        If naam = "Totaal" Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TotaalTekst"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MargeTekst"))
        End If
    End Sub

#Region "Analyse"
    Private Function Bedrag(d As Double) As String
        ' Zero amounts and text lines show blank.
        If IsTekstlijn OrElse d = 0.0 Then
            Return ""
        End If
        Return d.ToString("#,##0.00##", CultureInfo.CurrentCulture)
    End Function

    Public ReadOnly Property KostprijsTekst() As String
        Get
            Return Bedrag(Lijn.Kostprijs)
        End Get
    End Property

    ''' <summary>
    ''' winst tov eenheidsprijs (nettio)
    ''' </summary>
    Public ReadOnly Property MargeTekst As String
        Get
            ' Margin is the percentage of the net price. Eenheidsprijs 80 and Kostprijs 60 give
            ' "25,0 %". A net price of 0 shows a dash instead of dividing by zero, and there is no
            ' margin without a positive cost price.
            If IsTekstlijn OrElse Lijn.Kostprijs <= 0.0# Then
                Return ""
            ElseIf Lijn.Eenheidsprijs = 0.0# Then
                Return "–"
            Else
                Return ((Lijn.Eenheidsprijs - Lijn.Kostprijs) / Lijn.Eenheidsprijs * 100).ToString("0.0", CultureInfo.CurrentCulture) & " %"
            End If
        End Get
    End Property

    Public ReadOnly Property CatalogusprijsTekst As String
        Get
            Return Bedrag(Lijn.Catalogusprijs)
        End Get
    End Property

    Public ReadOnly Property StandaardprijsTekst As String
        Get
            Return Bedrag(Lijn.Standaardprijs)
        End Get
    End Property

    Public ReadOnly Property BijdragenTekst As String
        Get
            Return Bedrag(Lijn.Bijdragen)
        End Get
    End Property

    ''' <summary>
    ''' Shared by all rows. FaseTekst falls back to the bare number when a phase has no name here.
    ''' </summary>
    Public Shared Property Fasenamen As IDictionary(Of Integer, String) = New Dictionary(Of Integer, String)

    Public ReadOnly Property RekeningTekst As String
        Get
            ' Detail columns stay blank unless MetDetail is set on the line.
            If Not Lijn.MetDetail Then
                Return ""
            Else
                Return Lijn.Rekening
            End If
        End Get
    End Property

    Public ReadOnly Property FaseTekst As String
        Get
            If Not Lijn.MetDetail OrElse Lijn.Fase = 0 Then
                Return ""
            End If
            Dim n As String = Nothing
            If Fasenamen IsNot Nothing AndAlso Fasenamen.TryGetValue(Lijn.Fase, n) Then
                Return n
            Else
                Return Lijn.Fase.ToString(CultureInfo.CurrentCulture)
            End If
        End Get
    End Property

    Public ReadOnly Property RecupelTekst As String
        Get
            If Not Lijn.MetDetail Then
                Return ""
            Else
                Return Bedrag(Lijn.Recupel)
            End If
        End Get
    End Property

    Public ReadOnly Property AuvibelTekst As String
        Get
            If Not Lijn.MetDetail Then
                Return ""
            Else
                Return Bedrag(Lijn.Auvibel)
            End If
        End Get
    End Property

    Public ReadOnly Property BebatTekst As String
        Get
            If Not Lijn.MetDetail Then
                Return ""
            Else
                Return Bedrag(Lijn.Bebat)
            End If
        End Get
    End Property

    Public ReadOnly Property Lotnummer As String
        Get
            Return Lijn.Lotnummer
        End Get
    End Property

    Public ReadOnly Property Serienummer As String
        Get
            Return Lijn.Serienummer
        End Get
    End Property

    Public Property InfoOpgehaald As Boolean


#End Region

#Region "Verkoopvoorstelling"

    Private _leverancier As String = ""

    Public Property Leverancier As String
        Get
            Return _leverancier
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string.
            _leverancier = If(value, "")
            Meld("Leverancier")
        End Set
    End Property

    Private _artikelgroep As String = ""
    Public Property Artikelgroep As String
        Get
            Return _artikelgroep
        End Get
        Set(value As String)
            _artikelgroep = If(value, "")
            Meld("Artikelgroep")
        End Set
    End Property

    ''' <summary>
    ''' enkel een tekstlijn, vrij van artikel, uren of bedrag
    ''' </summary>
    Public ReadOnly Property IsTekstlijn As Boolean
        Get
            ' Derived, not stored: a free line with quantity and price both 0 counts as a text
            ' line, which blanks its numeric columns and blocks discount edits.
            Return Lijn.ArtikelId = 0 AndAlso
                Not Lijn.IsUren AndAlso
                Lijn.Aantal = 0 AndAlso
                Lijn.Eenheidsprijs = 0
        End Get
    End Property

    Public Sub Ververs()
        Meld(Nothing)
        ' Refreshes every binding and tells listeners the line changed, for use after outside code
        ' alters Lijn directly.
        RaiseEvent Gewijzigd()
    End Sub

    Public ReadOnly Property Uitleg As String
        Get
            ' The hour note takes precedence over the price source, and Nothing is returned when
            ' neither applies.
            If Lijn.IsUren AndAlso Lijn.Toelichting <> "" Then
                'uren: toelichting (+extra label bij toelichting op factuur)
                Return Lijn.Toelichting & If(Lijn.ToelichtingOpFactuur, VbCrLf & Vt("(komt op de factuur)"), "")
            ElseIf Prijsbron <> "" Then
                Return VerkoopTaal.PrijsbronTekst(Prijsbron)
            Else
                Return Nothing
            End If

        End Get
    End Property


#End Region
End Class
