Namespace Documenten


    ''' <summary>
    ''' Een oude versie van een document.
    ''' </summary>
    Public Class DocumentVersie
        Public Property Id As Long
        Public Property Tijd As DateTime
        Public Property Wie As String = ""

        ''' <summary>
        ''' (leeg) = lokale maatwerk-versie via Breyta; anders provider
        ''' ("Jefacto", "TMF", …), vanuit de laatste import.
        ''' </summary>
        Public Property Bron As String = ""
        Public Property Samenvatting As String = ""

        ''' <summary>
        ''' Verkooptotaal van de import aan de rechterkant.
        ''' Voor lokale versies niet gevuld.
        ''' </summary>
        Public Property Totaal As Double
        Public Property Lijnen As Integer
    End Class

    ''' <summary>
    ''' Een concreet verschil tussen twee versies: op de vergelijkbare lijn
    ''' (Waar), op veld Veld, opgegeven als `Toen` → `Nu`.
    ''' </summary>
    Public Class VersieVerschil
        ''' <summary>
        ''' All four fields are text, so numbers and dates must be converted to strings before they
        ''' are stored here.
        ''' </summary>
        Public Property Waar As String = ""
        Public Property Veld As String = ""
        Public Property Toen As String = ""
        Public Property Nu As String = ""
    End Class


End Namespace
