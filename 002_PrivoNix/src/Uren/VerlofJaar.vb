Namespace Uren

  Public Class VerlofSoort
    Public Property Looncode As Integer
    Public Property Naam As String = ""
    Public Property JaarRecht As Double
  End Class

  Public Class VerlofSaldo
    Public Property MedewerkerId As Integer
    Public Property Looncode As Integer
    Public Property Recht As Double
    ''' <summary>Of de looncode een eigen recht is: opgeslagen per looncode. Indien niet: gedeeld verlofsaldo</summary>
    Public Property EigenRecht As Boolean
    Public Property Opgenomen As Double
    Public Property Gepland As Double
    ''' <summary>
    ''' Can go negative when taken plus planned hours exceed the entitlement; e.g. 20 − 7.6 − 3.8
    ''' leaves 8.6 hours.
    ''' </summary>
    Public ReadOnly Property Rest As Double
      Get
        ' Rest is computed on every read, so it follows any change to the three amounts at once.
        Return Recht - Opgenomen - Gepland
      End Get
    End Property

  End Class

  ''' <summary>Het verlofsaldo (te raadplegen) en verlofplanning (mutaties) voor een jaar</summary>
  Public Class VerlofJaar
    Public Property Jaar As Integer
    Public Property Soorten As New List(Of VerlofSoort)
    Public Property Medewerkers As New List(Of (Id As Integer, Naam As String))
    Public Property Saldi As New List(Of VerlofSaldo)
    ''' <summary>Enkel de alleen te raadplegen afwezigheden, dus de vastgelegde (Id, Looncode, Uren)</summary>
    Public Property Afwezig As New List(Of (MedewerkerId As Integer, Looncode As Integer, Uren As Double))
    Public Property Looncodes As New List(Of Looncode)
    Public Property Dagtaak As Double = 7.6

    ''' <summary>
    ''' Returns Nothing when this employee has no balance for the pay code; if there are duplicates,
    ''' the first one wins.
    ''' </summary>
    Public Function Saldo(mw As Integer, looncode As Integer) As VerlofSaldo
      Return Saldi.FirstOrDefault(Function(s) s.MedewerkerId = mw AndAlso s.Looncode = looncode)
    End Function

    ''' <summary>
    ''' Unknown ids still get a name to display, e.g. "Looncode 12", so callers need no Nothing
    ''' check.
    ''' </summary>
    Public Function LooncodeNaam(id As Integer) As String
      Dim lc As Looncode = Looncodes.FirstOrDefault(Function(x) x.Id = id)
      If lc IsNot Nothing Then
        Return lc.Naam
      Else
        Return $"Looncode {id}"
      End If
    End Function


  End Class


  ''' <summary>Geldige invoer om een lang verlof/ziekte/... vast te leggen, als uren voor verschillende data</summary>
  Public Class AfwezigheidInvoer
    Public Property Medewerkers As New List(Of Integer)
    Public Property Van As Date
    Public Property Tot As Date
    Public Property Dagen As List(Of Date)
    Public Property Looncode As Integer
    Public Property UrenPerDag As Double?
    ''' <summary>Indien true, enkel een halve dag registreren</summary>
    Public Property HalveDag As Boolean
    Public Property Omschrijving As String = ""
    Public Property OokFeestdagen As Boolean
  End Class

End Namespace
