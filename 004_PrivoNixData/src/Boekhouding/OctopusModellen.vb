' Field-only data holders with no logic; every String field starts as an empty string rather than
' Nothing.
Namespace Boekhouding
Friend Class OctopusRelatie

    Public Id As Integer
    Public ExternId As Integer
    Public Naam As String = ""
    Public Voornaam As String = ""
    Public Btw As String = ""
    Public Straat As String = ""
    Public Postcode As String = ""
    Public Gemeente As String = ""
    Public Land As String = ""
    Public Email As String = ""
    ''' <summary>
    ''' Klant and Leverancier are independent flags, so a relation can have both set or neither.
    ''' </summary>
    Public Klant As Boolean
    Public Leverancier As Boolean
End Class
Friend Class OctopusGewijzigd

    Public BoekjaarId As Integer
    Public DagboekType As Integer
    Public DagboekNr As Integer
    Public Volgnummer As Integer
    ''' <summary>
    ''' Nullable, so a missing date stays distinct from the default Date value.
    ''' </summary>
    Public Documentdatum As Date?
    Public Vervaldatum As Date?
    Public RelatieId As Integer
    Public Commentaar As String = ""
    Public Referentie As String = ""
    Public Rekening As Integer
    Public Documentbedrag As Decimal
End Class
Friend Class OctopusBestand

    ''' <summary>
    ''' These four leading fields have the same names, types and order as in OctopusGewijzigd.
    ''' </summary>
    Public BoekjaarId As Integer
    Public DagboekType As Integer
    Public DagboekNr As Integer
    Public Volgnummer As Integer
    Public Naam As String = ""
End Class
End Namespace
