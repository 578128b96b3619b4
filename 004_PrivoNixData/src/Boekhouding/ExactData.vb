' Holds the settings and data shapes for posting sales invoices to an online accounting service.
' Uit builds an ExactInstellingen from the "exact."-prefixed values of a BoekhoudKoppeling: text
' is trimmed, flags are true only for "1", and each key has its own fallback. Administraties then
' joins the main division with the extra divisions parsed from a semicolon list. The other classes
' carry one sales posting (invoice, customer, VAT groups and text details), which ExactVerkoopData
' bundles together.
Imports PrivoNix.Boekhouding

Namespace Boekhouding
  Public Class ExactInstellingen
    Public Property BasisUrl As String = "https://start.exactonline.be"
    Public Property ClientId As String = ""
    Public Property Redirect As String = "https://www.erpvendor.example"
    Public Property Divisie As String = ""
    Public Property ExtraDivisies As String = ""
    Public Property TokenDatabases As String = ""
    Public Property Dagboek As String = "700"
    Public Property DagboekCN As String = ""
    Public Property Verkoopboeking As Boolean
    Public Property Artikel As String = ""
    ''' <summary>
    ''' Keys are case-insensitive, so Rekening("standaard") finds the entry stored under
    ''' "Standaard".
    ''' </summary>
    Public Property Gl As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property BtwMapping As Boolean
    Public Property TaksenApart As Boolean
    Public Property Verwerkt As Boolean
    Public Property BijlageExtra1 As Boolean
    Public Property Nummercontrole As Boolean = True
    Public Property Pdf As Boolean = True
    Public Property BestelbonKoppelen As Boolean
    Public Property Goedkeurder2 As String = ""
    Public Property Startdatum As String = "20240101"

    ''' <summary>
    ''' These are the fixed ledger keys that Uit reads, each lowercased under "exact.gl.". For
    ''' example, "Standaard" is read from "exact.gl.standaard".
    ''' </summary>
    Public Shared ReadOnly GlSleutels() As String = {"6", "12", "21", "MC", "IC", "ICD", "EC", "Standaard", "Recupel", "Auvibel", "Bebat"}

    ''' <summary>
    ''' This is the default indexer. Soort 1 returns Dagboek. Any other soort returns DagboekCN when
    ''' that is non-empty and otherwise falls back to Dagboek, so with DagboekCN "" soort 2 also
    ''' gives Dagboek.
    ''' </summary>
    Default Public ReadOnly Property DagboekVoor(soort As Integer) As String
      Get
        If soort = 1 Then Return Dagboek
        If DagboekCN <> "" Then Return DagboekCN
        Return Dagboek
      End Get
    End Property

    Public Function Rekening(sleutel As String) As String
      Dim waarde As String = Nothing
      ' A missing key gives "", a stored Nothing also becomes "", and any other value comes back
      ' trimmed.
      If Not Gl.TryGetValue(sleutel, waarde) Then Return ""
      Return If(waarde, "").Trim()
    End Function

    Public Shared Function Uit(k As BoekhoudKoppeling) As ExactInstellingen
      ' w reads a setting and trims it. b is true only when the trimmed value is exactly "1", so
      ' "true" or "yes" read as false.
      Dim w = Function(s As String, std As String) k.Waarde("exact." & s, std).Trim()
      Dim b = Function(s As String, std As String) k.Waarde("exact." & s, std).Trim() = "1"
      ' An empty basisurl or redirect falls back to the built-in default, and basisurl also loses
      ' any trailing slashes. The default passed to b decides the flag when the key is absent,
      ' which is why nummercontrole and pdf start as true.
      Dim i As New ExactInstellingen With {
        .BasisUrl = If(w("basisurl", "") = "", "https://start.exactonline.be", w("basisurl", "").TrimEnd("/"c)),
        .ClientId = w("clientid", ""),
        .Redirect = If(w("redirect", "") = "", "https://www.erpvendor.example", w("redirect", "")),
        .Divisie = w("divisie", ""),
        .ExtraDivisies = w("extradivisies", ""),
        .TokenDatabases = w("tokendatabases", ""),
        .Dagboek = w("dagboek", "700"),
        .DagboekCN = w("dagboekcn", ""),
        .Verkoopboeking = b("verkoopboeking", "0"),
        .Artikel = w("artikel", ""),
        .BtwMapping = b("btwmapping", "0"),
        .TaksenApart = b("taksenapart", "0"),
        .Verwerkt = b("verwerkt", "0"),
        .BijlageExtra1 = b("bijlageextra1", "0"),
        .Nummercontrole = b("nummercontrole", "1"),
        .Pdf = b("pdf", "1"),
        .BestelbonKoppelen = b("bestelbon", "0"),
        .Goedkeurder2 = w("goedkeurder2", ""),
        .Startdatum = w("startdatum", "20240101")
      }
      For Each sleutel In GlSleutels
        ' Every key gets an entry, empty when unset, so Gl always contains all the GlSleutels
        ' after Uit.
        i.Gl(sleutel) = w("gl." & sleutel.ToLowerInvariant(), "")
      Next
      Return i
    End Function
    Public Function Administraties() As List(Of ExactAdministratie)
      ' The main division comes first, using its own number as its name and with no prefix.
      Dim r As New List(Of ExactAdministratie) From {
        New ExactAdministratie With {.Divisie = Divisie, .Naam = Divisie, .Prefix = ""}
      }
      For Each extra In ParseExtra(ExtraDivisies)
        ' An extra entry with the same division number replaces the existing one, including the
        ' main entry, taking over its name and prefix. Among the extras, a later duplicate
        ' replaces an earlier one.
        Dim i = r.FindIndex(Function(a) a.Divisie = extra.Divisie)
        If i >= 0 Then r(i) = extra Else r.Add(extra)
      Next
      Return r
    End Function

    Public Shared Function ParseExtra(ruw As String) As List(Of ExactAdministratie)
      Dim r As New List(Of ExactAdministratie)
      If String.IsNullOrWhiteSpace(ruw) Then Return r
      ' Each entry has the form "division:name:prefix". For example, "123:Shop:W" gives Divisie
      ' 123, Naam Shop and Prefix W, while "456" alone gets Naam 456 and an empty Prefix. Any
      ' parts after the third are ignored.
      For Each regel In ruw.Split(";"c)
        Dim tekst = regel.Trim()
        ' Entries that are blank after trimming, or that have an empty division part, are skipped
        ' rather than added.
        If tekst = "" Then Continue For
        Dim delen = tekst.Split(":"c)
        Dim div = delen(0).Trim()
        If div = "" Then Continue For
        r.Add(New ExactAdministratie With {
          .Divisie = div,
          .Naam = If(delen.Length > 1, delen(1).Trim(), div),
          .Prefix = If(delen.Length > 2, delen(2).Trim(), "")
        })
      Next
      Return r
    End Function
  End Class

  Public Class ExactAdministratie
    Public Property Divisie As String = ""
    Public Property Naam As String = ""
    Public Property Prefix As String = ""
  End Class

  Public Class ExactFactuur
    Public Property Id As String = ""
    ''' <summary>
    ''' Soort starts at 1, and DagboekVoor maps that value to the main Dagboek.
    ''' </summary>
    Public Property Soort As Integer = 1
    Public Property Datum As Date?
    Public Property Vervaldatum As Date?
    Public Property RelatieId As Integer
    Public Property Naam As String
    Public Property Contact As String
    Public Property Betaaltermijn As String
    Public Property Ogm As String
    Public Property RefKlant As String
    Public Property Ref As String
    Public Property Param1 As String
    Public Property Projectadres As Integer
    Public Property TotaalExcl As Double
    Public Property TotaalIncl As Double
  End Class

  Public Class ExactKlant
    Public Property Id As Integer
    Public Property Ref As String
    Public Property Naam As String
    Public Property Gemeente As String
    Public Property Tel As String
    Public Property Fax As String
    Public Property Email As String
    Public Property Postcode As String
    Public Property Land As Integer
    Public Property Betaaltermijn As Integer
    Public Property Btw As String
    Public Property BtwType As Integer
    Public Property Straat As String
  End Class

  ''' <summary>
  ''' Holds one VAT group: a base amount plus the Taks, Recupel, Auvibel and Bebat amounts for a
  ''' BtwCode and BtwType. The service code and ledger account are kept as strings and stay empty
  ''' until set.
  ''' </summary>
  Public Class ExactBtwGroep
    Public Property BtwCode As Integer
    Public Property BtwType As Integer
    Public Property Bedrag As Double
    Public Property Taks As Double
    Public Property Recupel As Double
    Public Property Auvibel As Double
    Public Property Bebat As Double
    Public Property ExactCode As String = ""
    Public Property ExactGl As String = ""
  End Class

  Public Class ExactVerkoopData
    Public Property Factuur As ExactFactuur
    Public Property Klant As ExactKlant
    ''' <summary>
    ''' Groepen starts as an empty list rather than Nothing, so groups can be added without creating
    ''' it first.
    ''' </summary>
    Public Property Groepen As List(Of ExactBtwGroep) = New List(Of ExactBtwGroep)
    Public Property Reden As String = ""
    Public Property Betaalcode As String = "3-"
    Public Property LandIso As String = ""
    Public Property Landnaam As String = ""
    Public Property Lijntekst As String = "totaal"
  End Class
End Namespace
