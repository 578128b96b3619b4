Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Centrale vertaalmachinerie van de ERP-applicaties. Koppelt elke door mensen gelezen
''' Nederlandse tekst die de gebruiker te zien krijgt aan zijn <b>Franse</b> vertaling.
''' </summary>
''' <remarks>
''' <para>
''' <b>Werking.</b> De applicatie blijft in het Nederlands geschreven: de in de code
''' voorkomende Nederlandse tekst is de sleutel. Bij het eerste gebruik laadt deze klasse alle
''' <c>fr.*.json</c>-bestanden (ingebed als assembly-resources) in een
''' Nederlands→Frans-woordenboek. Het gebruik verschilt naargelang de taal:
''' </para>
''' <list type="bullet">
''' <item><term>Nederlands.</term>
''' <description>De tekst wordt ongewijzigd teruggegeven.</description></item>
''' <item><term>Frans.</term>
''' <description>De Nederlandse sleutel wordt opgezocht en de Franse vertaling teruggegeven. Is er geen
''' vertaling beschikbaar, dan valt de oorspronkelijke (Nederlandse) tekst terug.</description></item>
''' </list>
''' <para>
''' Via <see cref="OntbrekendBijhouden"/> kan men opsporen welke in gebruik zijnde
''' teksten geen vertaling kennen.
''' </para>
''' </remarks>
Public NotInheritable Class Vertaling

    ''' <summary>
    ''' Nederlandse taal-constant.
    ''' </summary>
    Public Const Nederlands As Integer = 1
    ''' <summary>
    ''' Franse taal-constant.
    ''' </summary>
    Public Const Frans As Integer = 2

    Private Shared _OntbrekendBijhouden As Boolean

    ''' <summary>
    ''' Starts in Dutch, so Tekst and Formaat return without loading the dictionary until French is
    ''' activated.
    ''' </summary>
    Private Shared _taal As Integer = Nederlands

    ''' <summary>
    ''' Het (lui, eenmaal geladen) Nederlands→Frans-woordenboek, opgebouwd uit de
    ''' <c>fr.*.json</c>-resources.
    ''' </summary>
    Private Shared ReadOnly _fr As New Lazy(Of Dictionary(Of String, String))(AddressOf LaadFrans)

    ''' <summary>
    ''' Verzameling nog niet vertaalde Nederlandse teksten.
    ''' </summary>
    Private Shared ReadOnly _ontbrekend As New ConcurrentDictionary(Of String, Byte)

    ''' <summary>
    ''' De vertalingen die tijdens deze sessie teruggegeven werden; opdat die teksten
    ''' niet ten onrechte als vertaling-ontbrekend zouden gemeld worden.
    ''' </summary>
    Private Shared ReadOnly _uitvoer As New ConcurrentDictionary(Of String, Byte)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' De momenteel geactiveerde taal: Nederlands (1) of Frans (2).
    ''' </summary>
    Public Shared ReadOnly Property Taal As Integer
        Get
            Return _taal
        End Get
    End Property

    ''' <summary>
    ''' True wanneer op dit moment de Franse taal geactiveerd is.
    ''' </summary>
    Public Shared ReadOnly Property IsFrans As Boolean
        Get
            Return _taal = Frans
        End Get
    End Property

    ''' <summary>
    ''' Activeert de gegeven taal, zodat vanaf nu alle met <see cref="Tekst(String)"/>
    ''' vertaalde teksten in die taal verschijnen. Elke andere waarde dan Frans (2)
    ''' stelt het Nederlands in.
    ''' </summary>
    Public Shared Sub ZetTaal(taal As Integer)
        _taal = If(taal = Frans, Frans, Nederlands)
    End Sub

    ''' <summary>
    ''' Houdt bij welke Nederlandse teksten nog geen Franse vertaling hebben.
    ''' </summary>
    Public Shared Property OntbrekendBijhouden As Boolean
        Get
            Return _OntbrekendBijhouden
        End Get
        Set(value As Boolean)
            _OntbrekendBijhouden = value
        End Set
    End Property

    ''' <summary>
    ''' Geeft alle Nederlandse teksten terug die opgevraagd werden maar nog niet in de
    ''' <c>.json</c>-bestanden opgenomen zijn, alfabetisch gesorteerd.
    ''' </summary>
    Public Shared Function Ontbrekend() As IReadOnlyCollection(Of String)
        ' Returns a sorted copy, so later additions do not change it; ordinal order puts uppercase
        ' before lowercase, e.g. "Zoeken" before "adres".
        Return _ontbrekend.Keys.OrderBy(Function(x) x, StringComparer.Ordinal).ToList()
    End Function

    ''' <summary>
    ''' Geeft de tekst in de geactiveerde taal terug. In het Nederlands ongewijzigd; in het
    ''' Frans de vertaling die aan deze Nederlandse tekst gekoppeld is. Bestaat geen
    ''' vertaling, dan volgt terugval naar het Nederlands.
    ''' </summary>
    Public Shared Function Tekst(nl As String) As String
        ' The empty check also guards the lookup, since a Nothing key would make the dictionary
        ' throw; such input is never recorded as missing.
        If _taal = Nederlands OrElse String.IsNullOrEmpty(nl) Then Return nl

        Dim fr As String = Nothing
        ' The first French lookup runs LaadFrans; the default thread-safe mode of Lazy runs it
        ' only once, even with concurrent callers.
        If _fr.Value.TryGetValue(nl, fr) Then Return Gegeven(fr)

        Mis(nl)
        Return nl
    End Function

    ''' <summary>
    ''' Geeft de tekst in de geactiveerde taal terug. Dezelfde als <see cref="Tekst(String)"/>
    ''' maar met een context-prefix voor de sleutel (bijvoorbeeld een commando-ID), zodat men
    ''' eenzelfde zin op verschillende plaatsen een andere vertaling kan geven.
    ''' Zonder vertaling in die context valt men terug op <see cref="Tekst(String)"/>.
    ''' </summary>
    Public Shared Function Tekst(nl As String, context As String) As String
        If _taal = Nederlands OrElse String.IsNullOrEmpty(nl) Then Return nl
        Dim bruikbareContext = Not String.IsNullOrEmpty(context)

        Dim fr As String = Nothing
        ' Keys combine as "context|nl", e.g. context "cmd1" and "Opslaan" give "cmd1|Opslaan". A
        ' miss here is not recorded; only the plain fallback below can be.
        If bruikbareContext AndAlso _fr.Value.TryGetValue($"{context}|{nl}", fr) Then
            Return Gegeven(fr)
        End If

        Return Tekst(nl)
    End Function

    ''' <summary>
    ''' Zoals String.Format, maar de opmaaktekst wordt eerst naar de geactiveerde taal
    ''' vertaald. Lukt de opmaak met de Franse tekst niet, dan wordt de Nederlandse gebruikt.
    ''' </summary>
    Public Shared Function Formaat(f As FormattableString) As String
        If f Is Nothing Then Return ""
        ' This is the composite format, so a dictionary key must use placeholders: VtF($"{n}
        ' taken") looks up "{0} taken".
        Dim nl = f.Format
        If _taal = Nederlands Then
            Return String.Format(CultureInfo.CurrentCulture, nl, f.GetArguments())
        End If

        Dim fr As String = Nothing
        If Not _fr.Value.TryGetValue(nl, fr) Then
            Mis(nl)
            Return Gegeven(String.Format(CultureInfo.CurrentCulture, nl, f.GetArguments()))
        End If
        Try
            Return Gegeven(String.Format(CultureInfo.CurrentCulture, fr, f.GetArguments()))
        Catch ex As FormatException
            Return String.Format(CultureInfo.CurrentCulture, nl, f.GetArguments())
        End Try
    End Function

    ''' <summary>
    ''' Het volledige woordenboek van vertalingen Nederlands→Frans.
    ''' </summary>
    Public Shared Function AlleFrans() As IReadOnlyDictionary(Of String, String)
        Return _fr.Value
    End Function

    ''' <summary>
    ''' Registreert een teruggegeven vertaling.
    ''' </summary>
    Private Shared Function Gegeven(fr As String) As String
        If OntbrekendBijhouden Then
            ' Clearing above 50,000 entries bounds memory; afterwards texts returned before the
            ' clear can again be reported as missing.
            If _uitvoer.Count > 50000 Then _uitvoer.Clear()
            _uitvoer.TryAdd(fr, 0)
        End If

        Return fr
    End Function

    ''' <summary>
    ''' Ontbrekende Nederlandstalige tekst bijhouden.
    ''' </summary>
    Private Shared Sub Mis(nl As String)
        ' Texts without letters, such as "12:30", are never recorded, nor is a text already
        ' returned as a translation, so French output passed back in is not flagged.
        If OntbrekendBijhouden AndAlso nl.Any(AddressOf Char.IsLetter) AndAlso Not _uitvoer.ContainsKey(nl) Then _ontbrekend.TryAdd(nl, 0)
    End Sub

    ''' <summary>
    ''' Het woordenboek samenstellen uit de ingebedde .json-bestanden. Die worden in
    ''' alfabetische volgorde gelezen, zodat bij overlapping het laatste wint. Fouten worden
    ''' overgeslagen, opdat een slecht bestand niet de ganse taal kan doen falen.
    ''' </summary>
    Private Shared Function LaadFrans() As Dictionary(Of String, String)
        ' Ordinal comparison: keys must match exactly, so "opslaan" does not find "Opslaan".
        Dim woordenboek As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim assembly = GetType(Vertaling).Assembly

        ' Resource names are compared ordinally, so a resource named ...fr.b.json is applied after
        ' ...fr.a.json and overrides it.
        For Each naam In assembly.GetManifestResourceNames().
                Where(Function(n) n.StartsWith("PrivoNix.Vertalingen.fr.", StringComparison.Ordinal)).
                OrderBy(Function(n) n, StringComparer.Ordinal)
            Try
                Using stroom = assembly.GetManifestResourceStream(naam)
                    If stroom Is Nothing Then Continue For
                    Using lezer As New StreamReader(stroom)
                        ' The file is parsed completely before any entry is copied, so a file that
                        ' fails to parse adds nothing rather than part of its entries.
                        Dim bestand = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(lezer.ReadToEnd())
                        If bestand Is Nothing Then Continue For

                        ' Empty or null values are skipped, so they never replace a translation
                        ' from an earlier file.
                        For Each paar In bestand
                            ' Bij overlapping wint het laatste bestand (alfabetische volgorde).
                            If Not String.IsNullOrEmpty(paar.Value) Then woordenboek(paar.Key) = paar.Value
                        Next
                    End Using
                End Using
            Catch
                ' Een slecht bestand gewoon overslaan.
            End Try
        Next

        Return woordenboek
    End Function

End Class

''' <summary>
''' Verkorte vertaalfuncties voor gebruik in de applicaties.
''' </summary>
Public Module VertaalFuncties

    ''' <summary>
    ''' Geeft de tekst in de geactiveerde taal terug.
    ''' </summary>
    Public Function Vt(nl As String) As String
        Return Vertaling.Tekst(nl)
    End Function

    ''' <summary>
    ''' Geeft de tekst in de geactiveerde taal terug, vertaald binnen de gegeven context.
    ''' </summary>
    Public Function Vt(nl As String, context As String) As String
        Return Vertaling.Tekst(nl, context)
    End Function

    ''' <summary>
    ''' Vertaalt en vult een FormattableString in: <c>VtF($"...")</c>.
    ''' </summary>
    Public Function VtF(f As FormattableString) As String
        Return Vertaling.Formaat(f)
    End Function

End Module
