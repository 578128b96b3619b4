Imports System.Text

Namespace Offertes
''' <summary>
''' Tekstformule van een offerte, bijv. =[PC120]*1.2.
''' </summary>
Public Class OfferteFormule
    Public Property Id As Integer
    Public Property Formule As String = ""

    Public Overrides Function ToString() As String
        Return Formule
    End Function
End Class

''' <summary>
''' Reken-engine voor de berekening achter een <see cref="OfferteFormule"/>.
''' </summary>
Public Module Rekenformule
    ''' <summary>Rekent een berekening als "=123.50*1.2" uit en geeft het resultaat in <paramref name="uitkomst"/>.</summary>
    Public Function Reken(tekst As String, ByRef uitkomst As Double) As Boolean
        Dim formule As String = If(tekst, "").Trim()
        If formule.StartsWith("=") Then formule = formule.Substring(1)
        ' Removing spaces joins separate numbers, so "1 2" is read as 12.
        formule = formule.Replace(" ", "").Replace(ChrW(160), "").Replace("×", "*").Replace("÷", "/")
        If formule = "" Then Return False
        Dim lezer As New Formulelezer(formule)
        Try
            Dim w As Double = lezer.Som()
            ' Stopping before the end means characters were left over, e.g. "2)". That counts as
            ' an error, as do NaN and infinity, e.g. from 0^-1 or an overflowing power.
            If lezer.Plek <> formule.Length OrElse Double.IsNaN(w) OrElse Double.IsInfinity(w) Then Return False
            ' uitkomst is only written on success. On False the caller's value is unchanged.
            uitkomst = w
            Return True
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>Recursieve lezer voor + - * / ^ en haakjes.</summary>
    Private Class Formulelezer
        Private ReadOnly _s As String
        Public Plek As Integer

        Public Sub New(s As String)
            _s = s
        End Sub

        Private ReadOnly Property Huidig As Char
            Get
                ' ChrW(0) marks the end. It matches no operator, so every loop stops there.
                Return If(Plek >= _s.Length, ChrW(0), _s(Plek))
            End Get
        End Property

        Public Function Som() As Double
            Dim w As Double = Product()
            While Huidig = "+"c OrElse Huidig = "-"c
                Dim o As Char = Huidig
                Plek += 1
                Dim r As Double = Product()
                w = If(o = "+"c, w + r, w - r)
            End While
            Return w
        End Function

        Private Function Product() As Double
            Dim w As Double = Macht()
            While Huidig = "*"c OrElse Huidig = "/"c
                Dim o As Char = Huidig
                Plek += 1
                Dim r As Double = Macht()
                If o = "/"c Then
                    ' Only an exact zero divisor is refused. The FormatException is caught in
                    ' Reken, which then returns False.
                    If r = 0 Then Throw New FormatException("Delen door nul")
                    w /= r
                Else
                    w *= r
                End If
            End While
            Return w
        End Function

        Private Function Macht() As Double
            Dim w As Double = Teken()
            If Huidig = "^"c Then
                Plek += 1
                ' The recursion makes powers right-associative: 2^3^2 = 2^9 = 512. Sign binds
                ' tighter than ^, so -2^2 = 4 and 2^-1 = 0.5.
                Return w ^ Macht()
            End If
            Return w
        End Function

        Private Function Teken() As Double
            If Huidig = "-"c Then
                Plek += 1
                Return -Teken()
            ElseIf Huidig = "+"c Then
                Plek += 1
                Return Teken()
            Else
                Return Basis()
            End If
        End Function

        Private Function Basis() As Double
            If Huidig = "("c Then
                Plek += 1
                Dim w As Double = Som()
                If Huidig <> ")"c Then Throw New FormatException("Haakje ontbreekt")
                Plek += 1
                Return w
            End If
            Dim start As Integer = Plek
            Dim heeftDecimaal As Boolean = False
            While Plek < _s.Length
                Dim c As Char = _s(Plek)
                If Char.IsDigit(c) Then
                    Plek += 1
                ElseIf (c = ","c OrElse c = "."c) AndAlso Not heeftDecimaal Then
                    heeftDecimaal = True
                    Plek += 1
                Else
                    Exit While
                End If
            End While
            Dim getal As String = _s.Substring(start, Plek - start).Replace(",", ".")
            Dim uitkomst As Double
            If getal = "" OrElse getal = "." OrElse Not Double.TryParse(getal, Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, uitkomst) Then
                Throw New FormatException("Geen getal")
            End If
            Return uitkomst
        End Function
    End Class
End Module

''' <summary>
''' Hulpfuncties voor artikelnummers tussen blokhaken, zowel voor het tonen van de waarde tijdens het maken van een formule
''' als voor de berekening in <see cref="Rekenformule"/>.
''' </summary>
Public Module Offerteformules
    Private Function Sleutel(code As String) As String
        ' Keys are trimmed and upper-cased, so lookups ignore case and surrounding spaces.
        Return If(code, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' De hoeveelheid per codenummer in de offerte.
    ''' <para>Zonder materiaal telt elke regel zijn aantal op bij wat er al staat.</para>
    ''' <para>Met materiaal tellen goedgekeurde posten hun aantal op, en het materiaal uit hun stuklijsten:</para>
    ''' <para>variabele hoeveelheden maal het aantal van de regel, vaste hoeveelheden zoals ze staan.</para>
    ''' </summary>
    Public Function Hoeveelheden(lijnen As IEnumerable(Of OfferteLijn), middelen As IEnumerable(Of ElementMiddel), materiaal As Boolean) As Dictionary(Of String, Double)
        Dim bijZonderheid As New Dictionary(Of String, Double)
        Dim optellen = Sub(code As String, aantal As Double?)
                           ' Lines with no quantity or an empty code add nothing.
                           If Not aantal.HasValue Then Return
                           Dim sl = Sleutel(code)
                           If sl = "" Then Return
                           Dim huidig As Double
                           bijZonderheid.TryGetValue(sl, huidig)
                           bijZonderheid(sl) = huidig + aantal.Value
                       End Sub
        ' Without material, every line counts, whatever its approval or variant flag.
        If materiaal = False Then
            'Zonder materiaal tellen alle regels hun aantal op.
            For Each lijn In lijnen
                optellen(lijn.Code, lijn.Aantal)
            Next
            Return bijZonderheid
        End If
        Dim middelenPerComposition = If(middelen, Enumerable.Empty(Of ElementMiddel)()).ToLookup(Function(m) m.CompositionId)
        Dim isPostOfVerw = Function(soort As Integer) soort = 1 OrElse soort = 0
        For Each lijn In lijnen
            ' Unapproved lines and variants are skipped, including their bill of materials.
            If lijn.Goedgekeurd = False OrElse lijn.IsVariant Then Continue For
            ' A line's own quantity counts only for posts of type 0 or 1. Other types contribute
            ' only through their composition.
            If lijn.IsPost AndAlso isPostOfVerw(lijn.ArtType) Then
                optellen(lijn.Code, lijn.Aantal)
            End If
            If lijn.CompositionId = 0 Then Continue For
            Dim composition = middelenPerComposition(lijn.CompositionId).ToList()
            If lijn.ArtType = 0 Then
                'Samenstelling: variabele hoeveelheden maal het aantal van de regel, vaste hoeveelheden zoals ze staan.
                For Each m In composition.Where(Function(x) isPostOfVerw(x.ArtType))
                    ' Example: component 3 on a line of 4 gives 12 when variable, 3 when fixed. If
                    ' either quantity is missing, the product is empty and is skipped.
                    optellen(m.Code, If(Not m.Vast, m.Aantal * lijn.Aantal, m.Aantal))
                Next
            ElseIf lijn.ArtType = 5 Then
                'Stuklijst van een verwijzing, twee niveaus mogelijk. Hoeveelheid is afhankelijk van de bladeren.
                For Each m In composition.Where(Function(x) x.Niveau = 1 AndAlso isPostOfVerw(x.ArtType) AndAlso Not x.Vast)
                    optellen(m.Code, m.Aantal * lijn.Aantal)
                Next
                ' Fixed components are added once at every level, including level 2, without any
                ' multiplier.
                For Each m In composition.Where(Function(x) isPostOfVerw(x.ArtType) AndAlso x.Vast)
                    optellen(m.Code, m.Aantal)
                Next
                ' A level-1 sub-reference adds nothing itself. Only its variable level-2 leaves
                ' count.
                For Each subverw In composition.Where(Function(x) x.Niveau = 1 AndAlso x.ArtType = 5)
                    For Each m In composition.Where(Function(x) x.Niveau = 2 AndAlso x.ParentSeqNr = subverw.SeqNr AndAlso isPostOfVerw(x.ArtType) AndAlso Not x.Vast)
                        If subverw.Aantal.HasValue Then If m.Aantal.HasValue Then optellen(m.Code, If(Not subverw.Vast, subverw.Aantal.Value * lijn.Aantal, subverw.Aantal.Value) * m.Aantal.Value)
                    Next
                Next
            End If
        Next
        Return bijZonderheid
    End Function

    ''' <summary>
    ''' Rekent een berekening met artikelnummers tussen blokhaken uit.
    ''' <paramref name="uitkomst"/> bevat de uitkomst, <paramref name="uitleg"/> de berekening voor de gebruiker,
    ''' met bij elk artikelnummer de hoeveelheid erachter.
    ''' Geeft True bij een goede uitkomst, False bij een fout in de berekening.
    ''' </summary>
    Public Function Reken(formule As String, hoeveelheden As IDictionary(Of String, Double), ByRef uitkomst As Double, ByRef uitleg As String) As Boolean
        Dim f As String = If(formule, "")
        ' Only the text after the first "=" is evaluated. Anything before it is ignored, and text
        ' without "=" is used whole.
        Dim gelijk As Integer = f.IndexOf("="c)
        Dim omschrijving As String = If(gelijk >= 0, f.Substring(gelijk + 1), f)

        Dim versie As New StringBuilder          'wat naar de rekenmachine gaat (alle codes als hun hoeveelheid)
        Dim uitleglijn As New List(Of String)    'wat de gebruiker ziet (alle codes als "PC120 = 25")
        Dim i As Integer = 0
        While i < omschrijving.Length
            Dim c As Char = omschrijving(i)
            If c = "["c Then
                Dim einde As Integer = omschrijving.IndexOf("]"c, i + 1)
                If einde < 0 Then
                    uitleg = "Er staat een [ zonder ]."
                    Return False
                End If
                Dim code As String = omschrijving.Substring(i + 1, einde - i - 1).Trim()
                Dim hoeveelheidCode As Double
                Dim bekend As Boolean = hoeveelheden IsNot Nothing AndAlso hoeveelheden.TryGetValue(Sleutel(code), hoeveelheidCode)
                ' TryGetValue leaves hoeveelheidCode at 0 when the code is unknown, so an unknown code still
                ' takes part in the calculation as 0. The text marks it as not in the quotation.
                uitleglijn.Add(String.Format("{0} = {1}{2}", code, hoeveelheidCode.ToString("#,##0.###", Globalization.CultureInfo.CurrentCulture), If(bekend, "", " (niet in de offerte)")))
                ' Each quantity is wrapped in parentheses so a negative value stays one operand,
                ' e.g. 2^[X] with X = -1 becomes 2^(-1) = 0.5. The invariant "0.###" style format
                ' never writes E notation, which the parser could not read.
                versie.Append("(").Append(hoeveelheidCode.ToString("0.############", Globalization.CultureInfo.InvariantCulture)).Append(")")
                i = einde + 1
            ElseIf c = "]"c Then
                uitleg = "Er staat een ] zonder [."
                Return False
            Else
                versie.Append(c)
                i += 1
            End If
        End While

        If versie.ToString().Trim() = "" Then
            uitleg = "Er staat geen berekening na het =-teken."
            Return False
        End If
        If Not Rekenformule.Reken(versie.ToString(), uitkomst) Then
            uitleg = "Dit is geen geldige berekening (gebruik + - * / ^ en haakjes, artikelnummers tussen [ ])."
            Return False
        End If
        uitleg = If(uitleglijn.Count = 0, "Geen artikelnummers tussen [ ].", String.Join(" · ", uitleglijn))
        Return True
    End Function
End Module
End Namespace
