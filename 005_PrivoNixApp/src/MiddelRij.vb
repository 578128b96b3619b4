' Presents an ElementMiddel as an editable grid row whose values are all strings. Getters format
' numbers with Getal, which shows a missing value as an empty cell. Setters parse with Lees and
' write to the model only when the value actually changes. Every accepted change goes through
' Meld, which notifies the grid and then calls the callback passed to the constructor. Kost is
' derived from the model on every read, so it follows edits to Aantal without its own setter.
Imports System.ComponentModel

''' <summary>
''' Een ElementMiddel binnen de editor, als rij in het raster. Niveau 2 is een oa.-extra.
''' Waarden zonder getal toont het raster leeg.
''' </summary>
Public Class MiddelRij
    Implements INotifyPropertyChanged

    Public ReadOnly Property Middel As Offertes.ElementMiddel
    ''' <summary>
    ''' Callback that Meld invokes after each accepted change. It may be Nothing, because Meld calls
    ''' it with ?.Invoke.
    ''' </summary>
    Private ReadOnly _gewijzigd As System.Action

    Public Sub New(m As Offertes.ElementMiddel, gewijzigd As System.Action)
        Middel = m
        _gewijzigd = gewijzigd
    End Sub

    ' Melden geeft ook het raster een seintje dat het werd aangepast.
    Private Sub Meld()
        ' A Nothing property name tells bindings to re-read every property, so the derived Kost
        ' and Soort cells refresh as well.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
        _gewijzigd?.Invoke()
    End Sub

    ''' <summary>
    ''' The default format groups thousands and keeps up to four decimals in the current culture.
    ''' For example, 1234.5 becomes "1,234.5" under en-US.
    ''' </summary>
    Private Shared Function Getal(v As Double?, Optional formaat As String = "#,##0.####") As String
        If Not v.HasValue Then Return ""
        Return v.Value.ToString(formaat, Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Blank or whitespace text is accepted and clears the value. Text that OfferteRij.LeesGetal
    ''' rejects returns False, and the setters then leave the model untouched.
    ''' </summary>
    Private Shared Function Lees(tekst As String, ByRef waarde As Double?) As Boolean
        If String.IsNullOrWhiteSpace(tekst) Then
            waarde = Nothing
            Return True
        End If
        Dim d As Double
        If Not OfferteRij.LeesGetal(tekst, d) Then Return False
        waarde = d
        Return True
    End Function

    Public ReadOnly Property Soort As String
        Get
            ' Index 0 is empty so ArtType can index the array directly. Any ArtType outside 1 to 5
            ' shows an empty cell.
            Dim soorten = {"", "Mat.", "Arbeid", "Mtl.", "Oa.", "Element"}
            Dim s = If(Middel.ArtType >= 1 AndAlso Middel.ArtType <= 5, VertaalFuncties.Vt(soorten(Middel.ArtType), "kort"), "")
            ' Rows at Niveau 2 get an indented arrow prefix so they appear nested under their
            ' parent.
            Return If(Middel.Niveau = 2, "   ↳ " & s, s)
        End Get
    End Property
    Public ReadOnly Property Code As String
        Get
            Return Middel.Code
        End Get
    End Property
    Public Property Omschrijving As String
        Get
            Return Middel.Omschrijving
        End Get
        Set(v As String)
            ' Nothing from the grid is stored as an empty string rather than Nothing.
            If If(v, "") <> Middel.Omschrijving Then
                Middel.Omschrijving = If(v, "")
                Meld()
            End If
        End Set
    End Property
    Public Property Aantal As String
        Get
            Return Getal(Middel.Aantal)
        End Get
        Set(v As String)
            Dim n As Double?
            If Lees(v, n) Then
                ' Nullable.Equals compares both presence and value. Clearing a filled cell
                ' therefore counts as a change, while clearing an already empty cell does not.
                If Not Nullable.Equals(n, Middel.Aantal) Then
                    Middel.Aantal = n
                    Meld()
                End If
            End If
        End Set
    End Property
    Public Property Eenheid As String
        Get
            Return Middel.Eenheid
        End Get
        Set(v As String)
            ' The input is trimmed before it is compared and stored.
            If If(v, "").Trim() <> Middel.Eenheid Then
                Middel.Eenheid = If(v, "").Trim()
                Meld()
            End If
        End Set
    End Property
    Public Property KostMateriaal As String
        Get
            Return Getal(Middel.KostMateriaal)
        End Get
        Set(v As String)
            Dim n As Double?
            If Lees(v, n) Then
                If Not Nullable.Equals(n, Middel.KostMateriaal) Then
                    Middel.KostMateriaal = n
                    Meld()
                End If
            End If
        End Set
    End Property
    Public Property Norm As String
        Get
            Return Getal(Middel.Norm)
        End Get
        Set(v As String)
            Dim n As Double?
            If Lees(v, n) AndAlso Not Nullable.Equals(n, Middel.Norm) Then
                Middel.Norm = n
                Meld()
            End If
        End Set
    End Property
    Public Property Uurkost As String
        Get
            Return Getal(Middel.Uurkost)
        End Get
        Set(v As String)
            Dim n As Double?
            ' Uurkost is written with GetValueOrDefault, so a blank cell stores 0 instead of
            ' clearing the value. The getter then shows "0".
            If Lees(v, n) AndAlso n.GetValueOrDefault() <> Middel.Uurkost Then
                Middel.Uurkost = n.GetValueOrDefault()
                Meld()
            End If
        End Set
    End Property
    Public Property KostMaterieel As String
        Get
            Return Getal(Middel.KostMaterieel)
        End Get
        Set(v As String)
            Dim n As Double?
            If Lees(v, n) Then
                If Not Nullable.Equals(n, Middel.KostMaterieel) Then
                    Middel.KostMaterieel = n
                    Meld()
                End If
            End If
        End Set
    End Property
    Public Property KostOnderaanneming As String
        Get
            Return Getal(Middel.KostOnderaanneming)
        End Get
        Set(v As String)
            Dim n As Double?
            If Lees(v, n) Then
                If Not Nullable.Equals(n, Middel.KostOnderaanneming) Then
                    Middel.KostOnderaanneming = n
                    Meld()
                End If
            End If
        End Set
    End Property
    Public Property Vast As Boolean
        Get
            Return Middel.Vast
        End Get
        Set(v As Boolean)
            ' Only a real toggle notifies; re-setting the same value does nothing.
            If v <> Middel.Vast Then
                Middel.Vast = v
                Meld()
            End If
        End Set
    End Property
    ' Kost = aantal x kostprijs per stuk.
    Public ReadOnly Property Kost As String
        Get
            ' Op oa.-extra is het aantal leeg; dan telt 1 × n.
            Dim n = Middel.Aantal.GetValueOrDefault(If(Middel.Niveau = 2, 1, 0))
            ' Worked example: at Niveau 2 with an empty Aantal and KostPerStuk 12.5, the result is
            ' 1 × 12.5, shown as "12.50". At any other level an empty Aantal gives "0.00".
            Return (n * Middel.KostPerStuk).ToString("#,##0.00", Globalization.CultureInfo.CurrentCulture)
        End Get
    End Property

    ''' <summary>
    ''' This event is raised only from Meld.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
