Imports System.ComponentModel
Imports PrivoNix.Documenten

''' <summary>Een xaml-bindbare wrapper rond één `PrijsafspraakLijn`: de weergave van
''' een afspraak — brutoprijs als referentie, korting en prijs als te wijzigen waarden,
''' daaronder de prijs zonder afspraak met het verschil. Wijzigingen worden via
''' `Gewijzigd` gemeld; met `MagWijzigen` uit zijn de waarden niet bewerkbaar.</summary>
Public Class AfspraakRij
    Implements INotifyPropertyChanged

    Private _Lijn As PrijsafspraakLijn

    ''' <summary>Of de waarden (korting, prijs) bewerkbaar zijn.</summary>
    Public Property MagWijzigen As Boolean = True

    Public ReadOnly Property Lijn As PrijsafspraakLijn
        Get
            Return _Lijn
        End Get
    End Property

    ''' <summary>Wordt geheven na het wijzigen van korting of prijs.</summary>
    Public Event Gewijzigd()

    Public Sub New(l As PrijsafspraakLijn)
        _Lijn = l
    End Sub

    Public ReadOnly Property Artikelcode As String
        Get
            Return Lijn.Artikelcode
        End Get
    End Property

    Public ReadOnly Property Omschrijving As String
        Get
            Return Lijn.Omschrijving
        End Get
    End Property

    Public ReadOnly Property Eenheid As String
        Get
            Return Lijn.Eenheid
        End Get
    End Property

    ''' <summary>De basis van de lijn, met het kortingsgroep-nummer indien van toepassing.</summary>
    Public ReadOnly Property Basis As String
        Get
            Return Vt(Lijn.Basis) & If(Lijn.Kortingsgroep > 0, VtF($" (groep {Lijn.Kortingsgroep})"), "")
        End Get
    End Property

    Public ReadOnly Property Brutoprijs As String
        Get
            Return Lijn.Standaardprijs.ToString("#,##0.00##", Globalization.CultureInfo.CurrentCulture)
        End Get
    End Property

    Public Property Korting As String
        Get
            Return If(Lijn.Korting <> 0, Lijn.Korting.ToString("0.##", Globalization.CultureInfo.CurrentCulture), "")
        End Get
        Set(value As String)
            ' When editing is off, input is dropped without any notification.
            If Not MagWijzigen Then Return
            Dim k As Double
            ' Empty input clears the discount to 0, which the getter shows as an empty cell.
            If String.IsNullOrWhiteSpace(value) Then
                k = 0
            ElseIf Not LijnRij.LeesGetal(value.Replace("%", ""), k) Then
                Return
            End If
            ' With a discount group set, even an unchanged value still goes through ZetKorting;
            ' otherwise a change smaller than 0.000001 is ignored.
            If Math.Abs(k - Lijn.Korting) < 0.000001 AndAlso Lijn.Kortingsgroep = 0 Then Return
            Prijsafspraakregels.ZetKorting(Lijn, k)
            Ververs()
            RaiseEvent Gewijzigd()
        End Set
    End Property

    Public Property Prijs As String
        Get
            Return Lijn.Prijs.ToString("#,##0.00##", Globalization.CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            If Not MagWijzigen Then Return
            Dim p As Double
            ' Unparseable input is ignored. Prices show at most four decimals, so a difference
            ' below 0.00005 only comes from re-entering the shown text and does not count as a
            ' change.
            If Not LijnRij.LeesGetal(value, p) OrElse Math.Abs(p - Lijn.Prijs) < 0.00005 Then Return
            Prijsafspraakregels.ZetVastePrijs(Lijn, p)
            Ververs()
            RaiseEvent Gewijzigd()
        End Set
    End Property

    ''' <summary>De prijs zonder afspraak, met het verschil wanneer dat er is;
    ''' "—" wanneer er geen prijs zonder afspraak is.</summary>
    Public ReadOnly Property ZonderAfspraak As String
        Get
            If Not Lijn.ZonderAfspraak.HasValue Then Return "—"
            Dim verschil = Prijsafspraakregels.VerschilTekst(Lijn.Prijs, Lijn.ZonderAfspraak)
            Return Lijn.ZonderAfspraak.Value.ToString("#,##0.00##", Globalization.CultureInfo.CurrentCulture) &
                If(verschil = "" OrElse verschil = "gelijk", "", " · " & Vt(verschil))
        End Get
    End Property

    Public ReadOnly Property Verschil As String
        Get
            Return Vt(Prijsafspraakregels.VerschilTekst(Lijn.Prijs, Lijn.ZonderAfspraak))
        End Get
    End Property

    ''' <summary>Meldt de gebonden eigenschappen gewijzigd.</summary>
    Public Sub Ververs()
        ' These names must match the property names exactly. A new discount or price changes the
        ' text of both Verschil and ZonderAfspraak.
        For Each d In {"Basis", "Brutoprijs", "Korting", "Prijs", "Verschil", "ZonderAfspraak"}
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(d))
        Next
    End Sub

    ''' <summary>Meldt van buitenaf een gewijzigde waarde.</summary>
    Public Sub MeldGewijzigd()
        RaiseEvent Gewijzigd()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
