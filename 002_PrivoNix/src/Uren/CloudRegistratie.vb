Namespace Uren
''' <summary>
'''     Een <b>tijdsregistratie of jobregistratie</b> uit de cloud, zoals ze in de
'''     wachtlijst van het ERP staat.
''' </summary>
Public Class CloudRegistratie

    Public Property Id As Integer
    ''' <summary>
    ''' Part of Sleutel. SoortTekst only spells out TC and JR.
    ''' </summary>
    Public Property Soort As String = ""              ' TC, JR, TK of JK
    Public Property CloudId As Integer                ' Id in de clouddatabase

    ' De medewerker
    Public Property MedewerkerId As Integer
    Public Property Medewerker As String = ""

    ' De datum en het tijdvak
    Public Property Datum As Date
    Public Property Van As TimeSpan?
    ''' <summary>
    ''' Either may be empty. TijdTekst then gives an empty string.
    ''' </summary>
    Public Property Tot As TimeSpan?

    ' In uren
    Public Property Uren As Double
    Public Property ProjectId As String = ""
    Public Property ProjectNaam As String = ""

    ' De codes en opties van de registratie
    Public Property Firma As Integer
    Public Property Uurcode As Integer
    Public Property Looncode As Integer
    Public Property Omschrijving As String = ""
    Public Property Opmerking As String = ""
    Public Property Km As Double
    Public Property Vervoer As Integer
    Public Property IsPauze As Boolean

    Public Property Fase As Integer

    Public Property Document As String = ""

    ' Wanneer de registratie opgehaald werd
    Public Property Opgehaald As Date

    ' 0 = klaar, 1 = Geboekt, 2 = Genegeerd
    Public Property Status As Integer
    Public Property Kiezen As Boolean = False

    Public Property Meldingen As New List(Of String)

    ' De volledige naam voor TC en JR; andere soorten geven de code zelf.
    Public ReadOnly Property SoortTekst As String
        Get
            Select Case Soort
                Case "TC" : Return "Tijdsregistratie"
                Case "JR" : Return "Jobregistratie"
                Case Else : Return Soort
            End Select
        End Get
    End Property

    '<time>-<time>
    Public ReadOnly Property TijdTekst As String
        Get
            ' The colon is escaped for the TimeSpan format. For example, 8:30 and 12:00 give
            ' "08:30–12:00".
            Return If(CBool(Van.HasValue) AndAlso CBool(Tot.HasValue), _
             String.Format("{0:hh\:mm}–{1:hh\:mm}", Van.Value, Tot.Value), "")
        End Get
    End Property

    ' Een korte tekst over de toestand van de registratie
    Public ReadOnly Property Toestand As String
        Get
            ' Status takes precedence over Meldingen, so a booked registration with messages still
            ' shows "Geboekt". Any other status without messages shows "Klaar".
            Return If(Status = 1, "Geboekt", If(Status = 2, "Genegeerd", If(Meldingen.Count > 0, "Nakijken", "Klaar")))
        End Get
    End Property

    ' Alle meldingen op één lijn
    Public ReadOnly Property MeldingTekst As String
        Get
            ' An empty list gives an empty string.
            Return [String].Join("; ", Meldingen)
        End Get
    End Property

    ' Een unieke sleutel uit soort en cloud-Id
    Public ReadOnly Property Sleutel As String
        Get
            ' For example, Soort "TC" with CloudId 42 gives "CM:TC:42". The key is only unique
            ' while that pair is unique.
            Return String.Format("CM:{0}:{1}", Soort, CloudId)
        End Get
    End Property
End Class
End Namespace
