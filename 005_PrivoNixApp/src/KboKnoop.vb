Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Eén code in de KBO-boom: een naam, het aantal bedrijven waarop die code
''' wordt gevonden, en de kinderen.
''' </summary>
Public Class KboKnoop
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Een code is gekozen of teruggenomen.
    ''' </summary>
    Public Shared Event Gewijzigd As EventHandler

    Public Property Code As String = ""
    Public Property Omschrijving As String = ""
    Public Property Ouder As KboKnoop
    Public ReadOnly Property Kinderen As New List(Of KboKnoop)
    ''' <summary>
    ''' De <em>zichtbare</em> kinderen, zoals de boom ze weergeeft.
    ''' </summary>
    Public ReadOnly Property Zichtbaar As New ObservableCollection(Of KboKnoop)

    ''' <summary>
    ''' De bindbare <em>toonnaam</em> van deze code — de code en de
    ''' omschrijving naast elkaar — zoals de naamboom ze toont.
    ''' </summary>
    Public ReadOnly Property Label As String
        Get
            ' Two spaces separate the code from the description in the tree label.
            Return Code & "  " & Omschrijving
        End Get
    End Property

    ''' <summary>
    ''' Het aantal bedrijven met deze code.
    ''' </summary>
    Public Property Aantal As Integer
        Get
            Return _aantal
        End Get
        Set(waarde As Integer)
            ' AantalTekst and Doorzichtig are derived from _aantal, so they are announced with it.
            If _aantal <> waarde Then
                _aantal = waarde
                Meld("Aantal")
                Meld("AantalTekst")
                Meld("Doorzichtig")
            End If
        End Set
    End Property
    Private _aantal As Integer

    ''' <summary>Het aantal als tekst, met scheidingstekens per duizend.</summary>
    Public ReadOnly Property AantalTekst As String
        Get
            ' The current culture sets the separator. For example, 12345 shows as "12.345" in
            ' nl-BE.
            Return _aantal.ToString("N0", Globalization.CultureInfo.CurrentCulture)
        End Get
    End Property

    ''' <summary>Volledig zichtbaar als er bedrijven met deze code zijn; anders gedimd.</summary>
    Public ReadOnly Property Doorzichtig As Double
        Get
            Return If(_aantal <> 0, 1.0, 0.45)
        End Get
    End Property

    ''' <summary>De tak van deze code is open in de naamboom.</summary>
    Public Property IsOpen As Boolean
        Get
            Return _open
        End Get
        Set(waarde As Boolean)
            If _open <> waarde Then
                _open = waarde
                Meld("IsOpen")
            End If
        End Set
    End Property
    Private _open As Boolean

    ''' <summary>
    ''' De vinkjesstaat van deze code: aangevinkt, niet aangevinkt, of <c>Nothing</c>
    ''' als de kinderen verschillen.
    ''' Kiezen zet deze code en alle ondergeschikte codes op die staat.
    ''' </summary>
    Public Property IsChecked As Boolean?
        Get
            Return _gekozen
        End Get
        Set(waarde As Boolean?)
            ' Zet deze code en al zijn afstammelingen op dezelfde staat; de
            ' bovenliggende codes volgen via Herbereken().
            ZetOmlaag(waarde.GetValueOrDefault(True))
            Ouder?.Herbereken()
            ' Raised only after the subtree and all ancestors are consistent.
            RaiseEvent Gewijzigd(Me, EventArgs.Empty)
        End Set
    End Property
    Private _gekozen As Boolean? = False

    ''' <summary>
    ''' Zet deze code <em>en al zijn afstammelingen</em> op de staat
    ''' <paramref name="waarde"/>.
    ''' </summary>
    Public Sub ZetOmlaag(waarde As Boolean)
        ' The node itself is set first, then every descendant.
        ZetEigen(waarde)
        ' This walks Kinderen, not Zichtbaar, so children hidden from the tree change too.
        For Each kind In Kinderen
            kind.ZetOmlaag(waarde)
        Next
    End Sub

    ''' <summary>
    ''' Zet alleen <em>deze</em> code op de staat <paramref name="waarde"/> (of
    ''' deels gekozen, <c>Nothing</c>), zonder afstammelingen aan te raken.
    ''' </summary>
    Private Sub ZetEigen(waarde As Boolean?)
        ' Nothing is raised when the state is unchanged, which keeps recursion from flooding
        ' bindings.
        If Nullable.Equals(_gekozen, waarde) Then Exit Sub
        _gekozen = waarde
        Meld("IsChecked")
    End Sub

    ''' <summary>Werkt de staat van deze code bij uit die van zijn kinderen, en dan die van de bovenliggende codes.</summary>
    Public Sub Herbereken()
        ' A leaf keeps the state it was given.
        If Kinderen.Count = 0 Then Exit Sub
        ' One indeterminate child makes both tests fail, so the parent becomes Nothing. For
        ' example, children True and False give Nothing, and all True gives True.
        Dim alleGekozen = Kinderen.All(Function(k) k._gekozen.HasValue AndAlso k._gekozen.Value)
        Dim alleGemist = Kinderen.All(Function(k) k._gekozen.HasValue AndAlso Not k._gekozen.Value)
        Dim gekozen As Boolean? = If(alleGekozen, CType(True, Boolean?),
            If(alleGemist, CType(False, Boolean?), CType(Nothing, Boolean?)))
        ZetEigen(gekozen)
        ' The update climbs to the root, where Ouder is Nothing.
        Ouder?.Herbereken()
    End Sub

    Private Sub Meld(naam As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(naam))
    End Sub

End Class
