' One row of the stock list, holding both the values that were read and the text typed into the
' editor. Each *Invoer property returns the typed text once it is set, and otherwise falls back to
' a formatted form of the read value. InvoerWissen clears the typed text so the fallback applies
' again. Vrij, Waarde and Toestand are derived from the current amounts each time they are read.
Imports System.Globalization

Namespace Voorraad
''' <summary>Een opgemaakte rij voor de voorraadlijst.</summary>
Public Class VoorraadRij
    Public Property ArtId As Integer
    ''' <summary>Artikelsoort.</summary>
    Public Property ArtType As Integer = 1
    Public Property Code As String = ""
    Public Property Code2 As String = ""
    Public Property Ean As String = ""
    Public Property Omschrijving As String = ""
    Public Property Eenheid As String = ""
    Public Property LocatieId As Integer
    Public Property Locatie As String = ""
    Public Property Plaats As String = ""
    Public Property Aantal As Double
    Public Property Gereserveerd As Double
    Public Property Aankoopprijs As Double
    Public Property Minimum As Double
    Public Property Maximum As Double
    ''' <summary>Nog te ontvangen (via bestelling), niet meegeteld.</summary>
    Public Property Besteld As Double
    Public Property Leverancier As String = ""
    Public Property RefLeverancier As String = ""
    Public Property Catalogus As String = ""
    Public Property Groep As String = ""
    Public Property Fabrikant As String = ""
    Public Property LaatsteBeweging As Date?
    Public Property Actief As Boolean = True
    ''' <summary>Gereed-gemaakte tekst "15 mei 2026 14:23 (gebruiker)" als er aantal is geteld — of leeg.</summary>
    Public Property GeteldTekst As String = ""

    ' Invoervelden van de editor; ongevuld (Nothing) valt terug op de gelezen waarde.
    Public Property PlaatsInvoer As String
        Get
            ' The two-argument If falls back to Plaats only when nothing was typed (Nothing). An
            ' empty string that the editor set is kept, so the field can be cleared deliberately.
            Return If(_plaatsInvoer, Plaats)
        End Get
        Set
            _plaatsInvoer = Value
        End Set
    End Property
    Private _plaatsInvoer As String

    Public Property AantalInvoer As String
        Get
            ' The pattern groups thousands and keeps at most two decimals in the user's culture.
            ' For example, 1234.567 under a Dutch culture shows as "1.234,57", and 0 shows as "0".
            Return If(_aantalInvoer, Aantal.ToString("#,##0.##", CultureInfo.CurrentCulture))
        End Get
        Set
            _aantalInvoer = Value
        End Set
    End Property
    Private _aantalInvoer As String

    Public Property MinInvoer As String
        Get
            ' Unlike the amount, a minimum of 0 shows as an empty field, so "no minimum" and a
            ' typed 0 look the same until the user edits the field.
            Return If(_minInvoer,
                      If(Minimum <> 0, Minimum.ToString("#,##0.##", CultureInfo.CurrentCulture), ""))
        End Get
        Set
            _minInvoer = Value
        End Set
    End Property
    Private _minInvoer As String

    Public Property MaxInvoer As String
        Get
            ' Same fallback as the minimum: a maximum of 0 shows as blank.
            Return If(_maxInvoer,
                      If(Maximum <> 0, Maximum.ToString("#,##0.##", CultureInfo.CurrentCulture), ""))
        End Get
        Set
            _maxInvoer = Value
        End Set
    End Property
    Private _maxInvoer As String

    ''' <summary>Maakt de invoervelden leeg, na verwerking / sluiten.</summary>
    Public Sub InvoerWissen()
        ' Resetting to Nothing rather than "" is what brings back the fallback to the read values
        ' in the getters.
        _aantalInvoer = Nothing
        _minInvoer = Nothing
        _maxInvoer = Nothing
        _plaatsInvoer = Nothing
    End Sub

    Public ReadOnly Property Vrij As Double
        Get
            ' Vrij goes negative when reservations exceed stock. For example, Aantal 3 with
            ' Gereserveerd 5 gives -2.
            Return Aantal - Gereserveerd
        End Get
    End Property

    Public ReadOnly Property Waarde As Double
        Get
            ' Negative stock is counted as zero value. For example, Aantal -4 at a price of 10
            ' gives 0, while Aantal 4 gives 40.
            Return Math.Max(0, Aantal) * Aankoopprijs
        End Get
    End Property

    Public ReadOnly Property Toestand As String
        Get
            ' The state label is worked out from the amount, the minimum, the maximum and the last
            ' movement date on every read, so it tracks any change to these.
            Return VoorraadRegels.Toestand(Aantal, Minimum, Maximum, LaatsteBeweging)
        End Get
    End Property
End Class
End Namespace
