Option Strict On
Option Explicit On

Imports System.Text.Json.Serialization

Namespace Etiketten
''' <summary>
''' Eén etiketformaat. Er zijn twee soorten:
'''  - Vel: een raster van etiketten op een genormeerd papierformaat
'''    (A4, A3 of A5), bv. 3 × 8 etiketten van 70 × 37 mm.
'''  - Rol: één etiket op een rol voor een labelprinter, met de exacte
'''    etikethoogte (bv. Dymo, een rol van 57 mm breed).
''' Formaten zijn vrij in te geven of als kopie op te slaan; de
''' voorbeelden vormen enkel een startpunt. Alle afmetingen zijn in mm.
''' </summary>
Public Class EtiketFormaat

    Public Property Naam As String = ""

    ''' <summary>Ja: labelprinter met rol; Nee: vel voor een laserprinter.</summary>
    Public Property Printer As Boolean

    ''' <summary>Het papierformaat in mm (enkel een vel).</summary>
    Public Property PaginaBreedte As Double = 210.0
    Public Property PaginaHoogte As Double = 297.0

    ''' <summary>Aantal kolommen en rijen per vel (enkel een vel).</summary>
    Public Property Kolommen As Integer = 3
    Public Property Rijen As Integer = 8

    ''' <summary>Het etiket zelf: breedte × hoogte in mm.</summary>
    Public Property Breedte As Double = 70.0
    Public Property Hoogte As Double = 37.0

    ''' <summary>De marges op het vel en de afstand tussen etiketten in mm (enkel een vel).</summary>
    Public Property MargeBoven As Double
    Public Property MargeLinks As Double
    Public Property TussenKolommen As Double
    Public Property TussenRijen As Double

    '==================== AFGELEIDE WAARDEN ====================

    ''' <summary>Hoeveel etiketten er op één vel of rol passen.</summary>
    Public ReadOnly Property PerVel As Integer
        Get
            ' A roll always holds one label. Max(1, …) keeps the count at least 1 even before
            ' Controleer has rejected zero or negative counts.
            Return If(Printer, 1, Math.Max(1, Kolommen) * Math.Max(1, Rijen))
        End Get
    End Property

    ''' <summary>Het formaat van het uiteindelijke papier of de rol.</summary>
    <JsonIgnore>
    Public ReadOnly Property PapierBreedte As Double
        Get
            Return If(Printer, Breedte, PaginaBreedte)
        End Get
    End Property
    <JsonIgnore>
    Public ReadOnly Property PapierHoogte As Double
        Get
            Return If(Printer, Hoogte, PaginaHoogte)
        End Get
    End Property

    '==================== GEBRUIK ====================

    Public Function Kopie() As EtiketFormaat
        ' A shallow copy is enough: every field is a value type or a string.
        Return CType(MemberwiseClone(), EtiketFormaat)
    End Function

    ''' <summary>De fouten in dit formaat als één zin, of leeg.</summary>
    Public Function Controleer() As String
        If Breedte < 10 OrElse Hoogte < 8 Then Return "Een etiket is minstens 10 × 8 mm."
        ' For a roll, only the label size is checked. Sheet fields such as columns and margins are
        ' ignored.
        If Printer Then
            If Breedte > 300 OrElse Hoogte > 300 Then Return "Een etiket is hoogstens 300 × 300 mm."
            Return ""
        End If
        If Kolommen < 1 OrElse Rijen < 1 OrElse Kolommen > 20 OrElse Rijen > 40 _
            Then Return "Kies 1 tot 20 kolommen en 1 tot 40 rijen."
        If PaginaBreedte < 50 OrElse PaginaHoogte < 50 Then Return "Het vel is minstens 50 × 50 mm."
        ' Only the left and top margins are counted. For Avery L7159: 7.2 + 3 × 63.5 + 2 × 2.5 =
        ' 202.7 mm, which fits on 210.
        Dim breed = MargeLinks + Kolommen * Breedte + (Kolommen - 1) * TussenKolommen
        Dim hoog = MargeBoven + Rijen * Hoogte + (Rijen - 1) * TussenRijen
        ' An overrun of up to 0.5 mm is still accepted.
        If breed > PaginaBreedte + 0.5 Then _
            Return $"Te breed: {breed:0.#} mm aan etiketten en marge op een vel van {PaginaBreedte:0.#} mm."
        If hoog > PaginaHoogte + 0.5 Then _
            Return $"Te hoog: {hoog:0.#} mm aan etiketten en marge op een vel van {PaginaHoogte:0.#} mm."
        Return ""
    End Function

    Public Overrides Function ToString() As String
        Return Naam
    End Function

    '==================== VOORBEELDEN ====================

    ''' <summary>Veelgebruikte formaten, als startpunt om in te kopiëren.</summary>
    Public Shared ReadOnly Property Voorbeelden As IReadOnlyList(Of EtiketFormaat) =
            New List(Of EtiketFormaat) From {
        Vel("A4 3 × 8 · 70 × 37 mm (Avery 3474, Herma 4464)", 3, 8, 70.0, 37.0),
        Vel("A4 3 × 8 · 63,5 × 33,9 mm (Avery L7159)", 3, 8, 63.5, 33.9, 12.9, 7.2, 2.5),
        Vel("A4 3 × 7 · 70 × 42,3 mm (Avery 3652, Herma 4453)", 3, 7, 70.0, 42.3),
        Vel("A4 3 × 7 · 63,5 × 38,1 mm (Avery L7160)", 3, 7, 63.5, 38.1, 15.1, 7.2, 2.5),
        Vel("A4 2 × 7 · 99,1 × 38,1 mm (Avery L7163)", 2, 7, 99.1, 38.1, 15.1, 4.7, 2.5),
        Vel("A4 2 × 4 · 99,1 × 67,7 mm (Avery L7165)", 2, 4, 99.1, 67.7, 13.1, 4.7, 2.5),
        Vel("A4 4 × 10 · 48,5 × 25,4 mm (Avery 3657)", 4, 10, 48.5, 25.4),
        Rol("Labelprinter 62 × 29 mm (Brother DK-11209)", 62.0, 29.0),
        Rol("Labelprinter 57 × 32 mm (Dymo 11354)", 57.0, 32.0),
        Rol("Labelprinter 54 × 25 mm (Dymo 11352)", 54.0, 25.0),
        Rol("Labelprinter 100 × 50 mm (Zebra)", 100.0, 50.0)}

    Private Shared Function Vel(naam As String, kolommen As Integer, rijen As Integer, b As Double,
            h As Double, Optional boven As Double = -1, Optional links As Double = -1,
            Optional tussenK As Double = 0, Optional tussenR As Double = 0) As EtiketFormaat
        ' A margin of -1 means: centre the grid on A4 (210 × 297). For 3 × 8 at 70 × 37 this gives
        ' links 0 and boven (297 − 296) / 2 = 0.5. Max clamps at 0 when the labels are larger than
        ' the sheet.
        If links < 0 Then links = Math.Max(0.0, (210 - kolommen * b - (kolommen - 1) * tussenK) / 2)
        If boven < 0 Then boven = Math.Max(0.0, (297 - rijen * h - (rijen - 1) * tussenR) / 2)
        ' The page size keeps its A4 defaults.
        Return New EtiketFormaat With {.Naam = naam, .Kolommen = kolommen, .Rijen = rijen,
            .Breedte = b, .Hoogte = h, .MargeBoven = Math.Round(boven, 2),
            .MargeLinks = Math.Round(links, 2), .TussenKolommen = tussenK, .TussenRijen = tussenR}
    End Function

    Private Shared Function Rol(naam As String, b As Double, h As Double) As EtiketFormaat
        ' The page equals the label, and the grid is 1 × 1, so the sheet fields match a single
        ' label.
        Return New EtiketFormaat With {.Naam = naam, .Printer = True, .Breedte = b, .Hoogte = h,
            .PaginaBreedte = b, .PaginaHoogte = h, .Kolommen = 1, .Rijen = 1}
    End Function

End Class
End Namespace
