Imports System.ComponentModel
Imports System.Globalization
Imports PrivoNix.Beheer

''' <summary>
''' Bindbare, bewerkbare weergave van een <see cref="ElementLijn"/>. De interface wijzigt
''' de onderliggende lijn zelf; labels tonen de effect daarvan. Componenten krijgen een
''' aangepaste norm, items kunnen van aard wisselen (Tp -> onderbouw).
''' </summary>
Public Class ElementLijnRij
Implements INotifyPropertyChanged

    Public ReadOnly Property Lijn As ElementLijn

    ' Kostprijs zonder arbeidscomponent (voor componenten + ratio)
    Private ReadOnly _basis As Double

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Public Event Gewijzigd(rij As ElementLijnRij)

    Public Sub New(ByVal lijn As ElementLijn)
        _Lijn = lijn
        ' For type 5 the whole cost price is the fixed base; otherwise labour times norm is split
        ' off so Kostprijs can be rebuilt when either changes. Example: cost 50, labour 40, norm
        ' 0.5 gives base 30; norm 1 then gives 70.
        _basis = If(lijn.Type = 5, lijn.Kostprijs, lijn.Kostprijs - lijn.Loonkost * lijn.Norm)
    End Sub

    Public ReadOnly Property TypeNaam As String
        Get
            Return Lijn.TypeNaam
        End Get
    End Property

    Public ReadOnly Property Code As String
        Get
            Return Lijn.Code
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

    Public Property Aantal As String
        Get
            Return Lijn.Aantal.ToString("0.####", CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Zet(value, Function() Lijn.Aantal, Sub(d) Lijn.Aantal = d, NameOf(Aantal))
        End Set
    End Property

    Public Property Norm As String
        Get
            Return Lijn.Norm.ToString("0.####", CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Zet(value, Function() Lijn.Norm, Sub(d) Lijn.Norm = d, NameOf(Norm))
        End Set
    End Property

    Public Property Loonkost As String
        Get
            Return Lijn.Loonkost.ToString("#,##0.00##", CultureInfo.CurrentCulture)
        End Get
        Set(value As String)
            Zet(value, Function() Lijn.Loonkost, Sub(d) Lijn.Loonkost = d, NameOf(Loonkost))
        End Set
    End Property

    ' Je kunt een labour item omzetten naar een onderbouw
    Public Property Tp As Boolean
        Get
            Return Lijn.Tp
        End Get
        Set(value As Boolean)
            ' Switching Tp leaves Kostprijs and Totaal as they are.
            If value <> Lijn.Tp Then
                Lijn.Tp = value
                Meld(NameOf(Tp))
                RaiseEvent Gewijzigd(Me)
            End If
        End Set
    End Property

    ' --- afgeleid ---

    Public ReadOnly Property Kostprijs As Double
        Get
            ' Type 5 lines ignore Loonkost and Norm entirely.
            Return If(Lijn.Type = 5, _basis, _basis + Lijn.Loonkost * Lijn.Norm)
        End Get
    End Property

    Public ReadOnly Property Totaal As Double
        Get
            Return Lijn.Aantal * Kostprijs
        End Get
    End Property

    ' Parse tekst naar getal, pas toe en geef signalen als het getal wijzigde.
    Private Sub Zet(ByVal tekst As String, ByVal huidig As Func(Of Double), ByVal zet As Action(Of Double), ByVal naam As String)
        Dim d As Double
        ' Text that does not parse, or a value within 1e-7 of the current one, changes nothing and
        ' raises no signals.
        If LeesGetal(tekst, d) AndAlso Not (Math.Abs(d - huidig()) < 0.0000001) Then
            zet(d)
            ' This must run after zet, because Kostprijs and Totaal read the new value.
            Lijn.Kostprijs = Kostprijs     ' cache ernaast mee bijwerken
            Lijn.Totaal = Totaal
            Meld(naam)
            Meld(NameOf(Kostprijs))
            Meld(NameOf(Totaal))
            RaiseEvent Gewijzigd(Me)
        End If
    End Sub

    Private Sub Meld(ByVal naam As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(naam))
    End Sub

    ''' <summary>Leest een getal uit nl-BE/gewoon tekstformaat.</summary>
    Public Shared Function LeesGetal(ByVal tekst As String, ByRef d As Double) As Boolean
        Dim s = If(tekst, "").Trim().Replace("€", "").Replace(" ", "")
        ' Empty input counts as zero rather than as a parse failure.
        If s = "" Then
            d = 0.0
            Return True
        End If
        ' A dot after the last comma makes commas thousands: "1,234.5" gives 1234.5.
        ' Otherwise, with a comma, dots are thousands and the comma is decimal: "1.234,5" gives 1234.5.
        If s.Contains(","c) AndAlso s.LastIndexOf("."c) > s.LastIndexOf(","c) Then
            s = s.Replace(",", "")                      ' komma = duizendtal
        ElseIf s.Contains(","c) Then
            s = s.Replace(".", "").Replace(","c, "."c)  ' punt = duizendtal
        ElseIf s.Count(Function(c) c = "."c) > 1 Then
            s = s.Replace(".", "")                      ' meerdere punten = duizendtal
        End If
        Return Double.TryParse(s, Globalization.NumberStyles.Float, CultureInfo.InvariantCulture, d)
    End Function
End Class
