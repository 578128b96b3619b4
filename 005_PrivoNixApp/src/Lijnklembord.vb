' Keeps the document lines copied during a session so that they can be pasted later. Zet stores
' them as a JSON snapshot in a shared field and records where they came from. Lees and Aantal
' deserialize that snapshot into new objects on every call, so later edits to the source lines or
' to pasted lines never reach the clipboard. AlsTekst renders lines as tab-separated rows.
' NieuweLijn makes a detached copy that is ready to insert into another document.
Imports System.Text.Json
Imports PrivoNix.Documenten

''' <summary>
''' Geheugensteuntje voor kopieer- en plakacties op documentlijnen voor een verkopen in een sessie.
''' </summary>
Public NotInheritable Class Lijnklembord
    Private Sub New()
    End Sub

    Public Shared Property Bron As String = ""
    ''' <summary>
    ''' Deserializes the whole snapshot just to count it. Before the first Zet it returns 0.
    ''' </summary>
    Public Shared ReadOnly Property Aantal As Integer
        Get
            If _lijnen IsNot Nothing Then
                Return Lees().Count
            End If
            Return 0
        End Get
    End Property

    Public Shared Sub Zet(lijnen As IEnumerable(Of DocumentLijn), bron As String)
        ' ToList materializes a lazy sequence once before serializing. Passing Nothing for lijnen
        ' throws here, and the previous snapshot stays in place.
        _lijnen = JsonSerializer.Serialize(lijnen.toList)
        Lijnklembord.Bron = bron
    End Sub

    Public Shared Function Lees() As List(Of DocumentLijn)
        If _lijnen Is Nothing Then
            Return New List(Of DocumentLijn)
        End If
        ' Falls back to an empty list if the JSON deserializes to Nothing.
        Return If(JsonSerializer.Deserialize(Of List(Of DocumentLijn))(_lijnen),
            New List(Of DocumentLijn))
    End Function

    Private Shared _lijnen As String

    ''' <summary>
    ''' Produces one row per line with the columns code, description, quantity, unit, unit price,
    ''' discount and total, separated by tabs. CR and LF in the description become spaces so each
    ''' line stays on one row. For example, quantity 2.5 at 10 gives "2,5", "10,00" and "25,00"
    ''' under a comma culture. Text lines keep only the description and unit.
    ''' </summary>
    Public Shared Function AlsTekst(lijnen As IEnumerable(Of DocumentLijn)) As String
        Dim ci = Globalization.CultureInfo.CurrentCulture
        Return String.Join(Environment.NewLine, lijnen.Select(
            Function(l) String.Join(Chr(9),
                {If(l.IsTekstlijn, "", l.Artikelcode),
                 l.Omschrijving.Replace(ChrW(13), " ").Replace(ChrW(10), " "),
                 If(l.IsTekstlijn, "", l.Aantal.ToString("0.###", ci)),
                 l.Eenheid,
                 If(l.IsTekstlijn, "", l.Eenheidsprijs.ToString("0.00##", ci)),
                 If(l.IsTekstlijn OrElse l.Korting = 0, "", l.Korting.ToString("0.##", ci)),
                 If(l.IsTekstlijn, "", ((l.Aantal * l.Eenheidsprijs).ToString("0.00", ci)))}
                 )))
    End Function

    Public Shared Function NieuweLijn(origineel As DocumentLijn, naarWerkbon As Boolean) As DocumentLijn
        ' The JSON round trip gives a deep copy. The resets below unlink it from posting, source
        ' documents, stock, reservation and contract. Hour details survive only when pasting into
        ' a werkbon.
        Dim l = JsonSerializer.Deserialize(Of DocumentLijn)(JsonSerializer.Serialize(origineel))
        l.Volgnr = 0
        l.IsDoorgeboekt = False
        l.NaarSoort = 0
        l.NaarNummer = ""
        l.VanOfferte = ""
        l.VanDocument = ""
        l.IsAfgeboekt = False
        l.IsGereserveerd = False
        l.ContractId = 0
        If l.IsUren AndAlso Not naarWerkbon Then
            l.IsUren = False
            l.WerknemerId = 0
            l.WerknemerNaam = ""
            l.Datum = Nothing
            l.Uursoort = 0
            l.Van1 = Nothing
            l.Tot1 = Nothing
            l.Van2 = Nothing
            l.Tot2 = Nothing
            l.Vervoer = 0
            l.Km = 0
            l.KmPrijs = 0
            l.Forfait = 0
            l.KmFactureren = False
            l.Toelichting = ""
            l.ToelichtingOpFactuur = False
        End If
        Return l
    End Function
End Class
