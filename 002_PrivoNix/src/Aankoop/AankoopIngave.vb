' Holds the header of one entry with its IngaveLijn rows, and works out its derived amounts when
' they are read. Korting, Mvh, Btw and TeBoeken are never stored. Each getter passes the current
' property values to AankoopIngaveRegels, so a change to Excl, Incl, Betalingskorting,
' NietOnderworpen, NietRecup or Lijnen shows up on the next read. The amounts depend on each other
' in a chain: Mvh uses Korting, and TeBoeken uses Mvh.
Namespace Aankoop
Public Class AankoopIngave

    Public Property Id As Integer

    ''' <summary>
    ''' IsCreditnota is true only when this is 2, so the default of 1, and any other value, reads as
    ''' false.
    ''' </summary>
    Public Property Soort As Integer = 1

    Public Property LeverancierId As Integer

    Public Property Leverancier As String = ""

    Public Property LeverancierNummer As String = ""

    Public Property LeverancierBtw As String = ""

    Public Property LeverancierLand As Integer

    Public Property Factuurnummer As String = ""

    ''' <summary>
    ''' Datum, Boekdatum and Vervaldatum take the date at the moment the object is constructed. They
    ''' are not updated when it is saved, so an entry created before midnight keeps the earlier day.
    ''' </summary>
    Public Property Datum As Date = Date.Today

    Public Property Boekdatum As Date = Date.Today

    Public Property Vervaldatum As Date = Date.Today

    Public Property Dagboek As String = ""

    Public Property Journaal As String = ""

    Public Property Referentie As String = ""

    Public Property Ogm As String = ""

    Public Property BtwType As Integer

    Public Property BtwCode As Integer

    Public Property ProjectId As String = ""

    Public Property ProjectNaam As String = ""

    Public Property Opmerking1 As String = ""

    Public Property Opmerking2 As String = ""

    Public Property Medewerker1 As String = ""

    Public Property Medewerker2 As String = ""

    Public Property Status As Integer

    Public Property Memo As String = ""

    Public Property Excl As Double

    Public Property Incl As Double

    Public Property Betalingskorting As Double

    Public Property NietOnderworpen As Double

    Public Property NietRecup As Double

    ''' <summary>
    ''' Each instance gets its own empty list, so TeBoeken can read Lijnen on a fresh object without
    ''' a null check.
    ''' </summary>
    Public Property Lijnen As List(Of IngaveLijn) = New List(Of IngaveLijn)

    Public Property Vergrendeld As String = ""

    Public Property HeeftArtikels As Boolean

    Public Property ManueelBoeken As Boolean

    Public Property Betaald As Double

    Public Property StandaardRekening As String = ""

    Public Property StandaardVentilatie As Integer

    Public Property Termijn As Integer

    Public Property Onderaannemer As Boolean

    ReadOnly Property IsCreditnota As Boolean
        Get
            Return Soort = 2
        End Get
    End Property

    ReadOnly Property Korting As Double
        Get
            ' Recomputed on every read from Excl and Betalingskorting. Mvh and TeBoeken call this
            ' indirectly too.
            Return AankoopIngaveRegels.Korting(Excl, Betalingskorting)
        End Get
    End Property

    ReadOnly Property Mvh As Double
        Get
            ' Mvh reads Korting, so AankoopIngaveRegels.Korting runs again each time Mvh is read.
            Return AankoopIngaveRegels.Mvh(Excl, Korting)
        End Get
    End Property

    ReadOnly Property Btw As Double
        Get
            Return AankoopIngaveRegels.KopBtw(Excl, Incl, NietOnderworpen, NietRecup)
        End Get
    End Property

    ReadOnly Property TeBoeken As Double
        Get
            ' Reading this runs the whole chain again (Korting, then Mvh) and also passes the line
            ' list.
            Return AankoopIngaveRegels.TeBoeken(Mvh, NietOnderworpen, NietRecup, Lijnen)
        End Get
    End Property

End Class
End Namespace
