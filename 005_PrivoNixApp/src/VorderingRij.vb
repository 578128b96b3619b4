' Wraps one VorderingLijn as a bindable grid row, formatting its numbers as Belgian-Dutch text and
' parsing edited text back into the line. Lines that are not posts show empty text in every
' numeric column and ignore edits. The Nu, Cumul and Procent setters write through to the line and
' then call Meld. Meld re-announces all executed columns and the amount, then raises Gewijzigd.
' Ververs re-announces the same columns plus Herzienbaar without raising Gewijzigd, for changes
' made to the line elsewhere.
Imports System.Globalization
Imports PrivoNix.Projecten

Public Class VorderingRij
    Implements ComponentModel.INotifyPropertyChanged

    Public ReadOnly Property Lijn As VorderingLijn

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler _
        Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Event Gewijzigd()

    ''' <summary>
    ''' nl-BE uses "." to group thousands and "," for decimals, so 1250.5 is shown as "1.250,5".
    ''' </summary>
    Private Shared ReadOnly Be As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    Public Sub New(ByVal l As VorderingLijn)
        _Lijn = l
    End Sub

    Public ReadOnly Property Positie As String
        Get
            Return Lijn.Positie
        End Get
    End Property

    Public ReadOnly Property PositieSoort As String
        Get
            ' A Meerwerk post at position "3.1" shows "3.1  M", while Bestek posts and non-post
            ' lines show only the position.
            Return Lijn.Positie & If(Lijn.IsPost AndAlso Lijn.Soort <> WerkSoort.Bestek,
                                     "  " & SoortKort,
                                     "")
        End Get
    End Property

    Public ReadOnly Property HoeveelheidEenheid As String
        Get
            If Not Lijn.IsPost Then Return ""

            ' Trim drops the trailing space when the line has no unit.
            Return ($"{Getal(Lijn.Hoeveelheid)} {Lijn.Eenheid}").Trim
        End Get
    End Property

    Public ReadOnly Property OmschrijvingKort As String
        Get
            ' Line breaks become spaces so the text fits on one row, and a missing description
            ' reads as empty.
            Dim t As String = If(Lijn.Omschrijving, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()

            ' Texts longer than 200 characters are cut to 200 and followed by an ellipsis.
            If t.Length <= 200 Then Return t

            Return t.Substring(0, 200) & "…"
        End Get
    End Property

    Public ReadOnly Property SoortKort As String
        Get
            ' Any post whose kind is neither Bestek nor Meerwerk is marked "E".
            Return If(Not Lijn.IsPost, "", If(
                      Lijn.Soort = WerkSoort.Bestek, "B", If(
                      Lijn.Soort = WerkSoort.Meerwerk, "M", "E")))
        End Get
    End Property

    Public ReadOnly Property Eenheid As String
        Get
            Return If(Not Lijn.IsPost, "", Lijn.Eenheid)
        End Get
    End Property

    Private Function Getal(ByVal d As Double) As String
        If Not Lijn.IsPost Then Return ""

        ' The format shows at most three decimals and drops trailing zeros, so 1234.5678 becomes
        ' "1.234,568" and 2 becomes "2".
        Return d.ToString("#,##0.###", Be)
    End Function

    Public ReadOnly Property Hoeveelheid As String
        Get
            Return Getal(Lijn.Hoeveelheid)
        End Get
    End Property

    Public ReadOnly Property Prijs As String
        Get
            If Not Lijn.IsPost Then Return ""

            Return Lijn.Eenheidsprijs.ToString("#,##0.00", Be)
        End Get
    End Property

#Region "Uitgevoerd"

    Public ReadOnly Property Vorig As String
        Get
            ' A zero quantity shows as an empty cell instead of "0", and the same holds for the
            ' Nu, Cumul, Procent and amount columns.
            If Not Lijn.IsPost OrElse Lijn.Vorig = 0 Then Return ""

            Return Getal(Lijn.Vorig)
        End Get
    End Property

    Public Property Nu As String
        Get
            If Not Lijn.IsPost OrElse Lijn.Nu = 0 Then Return ""

            Return Getal(Lijn.Nu)
        End Get
        Set(ByVal t As String)
            Dim d As Double

            ' Unreadable input, or the shown text committed unchanged ("1.250" is 1250, not 1,25), is
            ' dropped: the stored value is kept and no event is raised.
            If Not Lijn.IsPost OrElse t = Nu OrElse Not Fichevelden.LeesGetal(t, d) Then Return

            Lijn.Nu = d
            Meld()
        End Set
    End Property

    Public Property Cumul As String
        Get
            If Not Lijn.IsPost OrElse Lijn.Uitgevoerd = 0 Then Return ""

            Return Getal(Lijn.Uitgevoerd)
        End Get
        Set(ByVal t As String)
            Dim d As Double

            ' The cumulative value goes through ZetUitgevoerd and is not assigned directly.
            If Not Lijn.IsPost OrElse t = Cumul OrElse Not Fichevelden.LeesGetal(t, d) Then Return

            Lijn.ZetUitgevoerd(d)
            Meld()
        End Set
    End Property

    Public Property Procent As String
        Get
            If Not Lijn.IsPost OrElse Lijn.Uitgevoerd = 0 Then Return ""

            ' Shows one decimal at most, so 33.33 becomes "33,3".
            Return Lijn.PercUitgevoerd.ToString("0.#", Be)
        End Get
        Set(ByVal t As String)
            Dim d As Double

            ' "%" signs are stripped before parsing, so "50%" reads as 50. Unlike Nu and Cumul,
            ' there is no comparison with the shown text, so committing the text unchanged still
            ' calls ZetPercentage and raises the events.
            If Not Lijn.IsPost OrElse Not Fichevelden.LeesGetal(If(t, "").Replace("%", ""), d) Then Return

            Lijn.ZetPercentage(d)
            Meld()
        End Set
    End Property

    Public ReadOnly Property BedragTekst As String
        Get
            If Not Lijn.IsPost OrElse Lijn.Bedrag = 0 Then Return ""

            Return Fmt.Prijs(Lijn.Bedrag)
        End Get
    End Property


#End Region

#Region "Herzienbaar"

    Public Property Herzienbaar As Boolean
        Get
            Return Lijn.Herzienbaar
        End Get
        Set(ByVal b As Boolean)
            ' An unchanged value returns early, so a repeated assignment raises no events.
            If Lijn.Herzienbaar = b Then Return

            Lijn.Herzienbaar = b
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Herzienbaar)))
            RaiseEvent Gewijzigd()
        End Set
    End Property

    Private Sub Meld()
        ' All four columns are announced, whichever one was edited, so the grid re-reads each of
        ' them from the line.
        For Each t As String In {NameOf(Nu), NameOf(Cumul), NameOf(Procent), NameOf(BedragTekst)}
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(t))
        Next

        RaiseEvent Gewijzigd()
    End Sub

    Public Sub Ververs()
        ' Unlike Meld, this also announces Herzienbaar and raises no Gewijzigd, so a refresh is
        ' not reported as an edit.
        For Each t As String In {NameOf(Nu), NameOf(Cumul), NameOf(Procent), NameOf(BedragTekst), NameOf(Herzienbaar)}
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(t))
        Next
    End Sub

#End Region

End Class
