Imports Avalonia
Imports Avalonia.Controls
Imports Avalonia.Media

' Balk per project: omzet (achtergrond) en kost (balk), met markeringen voor
' de eindkost (prognose) en de gefactureerde omzet. Een gedeelde Schaal houdt
' balken tussen details vergelijkbaar; zonder Schaal geldt het maximum van de
' eigen waarden.
Public Class Projectbalk
    Inherits Control
    Public Property Omzet As Double
    Public Property Kost As Double
    Public Property Eindkost As Double
    Public Property Gefactureerd As Double
    Public Property Schaal As Double

    Public Sub New()
        Me.Height = 14
    End Sub

    Public Overrides Sub Render(ctx As DrawingContext)
        Dim breedte = Bounds.Width
        If breedte <= 0 Then Exit Sub
        ' The minimum of 1 avoids dividing by zero when every value is zero. A positive Schaal
        ' replaces this maximum.
        Dim max = Math.Max(1, {Omzet, Kost, Eindkost, Gefactureerd}.Max())
        If Schaal > 0 Then max = Schaal
        Dim pix = Function(v As Double) As Double
                      ' Values above the scale stop at the full width. For example, width 200 and
                      ' maximum 1000 turn 250 into 50 pixels.
                      Return Math.Max(0, Math.Min(breedte, breedte * v / max))
                  End Function
        ctx.DrawRectangle(Thema.Borstel("#EEF0F3"), Nothing, New Rect(0, 3, pix(Omzet), 8), 4, 4)
        ' Red when either the current cost or the forecast exceeds the revenue.
        Dim kleur = If(Kost > Omzet OrElse Eindkost > Omzet, "#D64545", "#0A72C2")
        ctx.DrawRectangle(Thema.Borstel(kleur), Nothing, New Rect(0, 3, pix(Kost), 8), 4, 4)
        If Eindkost > 0 Then
            ' A 2-pixel marker centred on the value, kept from starting left of 0.
            ctx.DrawRectangle(Thema.Borstel("#1F2933"), Nothing, New Rect(Math.Max(0, pix(Eindkost) - 1), 0, 2, 14))
        End If
        If Gefactureerd > 0 Then
            ctx.DrawRectangle(Thema.Borstel("#81C019"), Nothing, New Rect(Math.Max(0, pix(Gefactureerd) - 1.5), 0, 3, 14))
        End If
    End Sub
End Class
